namespace dramevel.nw.nwbc.browser.chromium
{
    /// <summary>The strings of Resource.resx: the JavaScript parts of sapbc-external.js.</summary>
    internal class Resource
    {
        private static System.Resources.ResourceManager _resourceManager;

        internal static System.Resources.ResourceManager ResourceManager =>
            _resourceManager ?? (_resourceManager = new System.Resources.ResourceManager("dramevel.nw.nwbc.browser.chromium.Resource", typeof(Resource).Assembly));
    }
}
