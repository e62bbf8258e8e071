namespace dramevel.nw.nwbc.browser
{
    using System.Runtime.InteropServices;

    /// <summary>The outcome of a script run in the page: whether it succeeded and what it returned (or the error).</summary>
    [ComVisible(true)]
    public interface IJavascriptResponse
    {
        bool Success { get; }
        object Result { get; }
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class JavascriptResponse : IJavascriptResponse
    {
        public JavascriptResponse(bool success, object result)
        {
            Success = success;
            Result = result;
        }

        public bool Success { get; }
        public object Result { get; }
    }
}
