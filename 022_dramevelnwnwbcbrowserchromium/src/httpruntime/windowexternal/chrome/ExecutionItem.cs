namespace dramevel.nw.nwbc.httpruntime.windowexternal.chrome
{
    /// <summary>A call kept for later: the name of a method of the browser control and its arguments.</summary>
    public class ExecutionItem
    {
        public ExecutionItem(string methodName, object[] args)
        {
            MethodName = methodName;
            Args = args;
        }

        public string MethodName { get; }

        public object[] Args { get; }
    }
}
