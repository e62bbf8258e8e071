namespace dramevel.nw.nwbc.model.api.runtime.simulator
{
    /// <summary>
    /// Records the last navigation of a canvas for tests that replay it instead of calling a back end: when
    /// <see cref="StoreNavigationContext"/> is on, the canvas stores each navigation's context and url here.
    /// </summary>
    public class NavigationSimulator
    {
        public static NavigationSimulator Instance { get; } = new NavigationSimulator();

        public bool StoreNavigationContext { get; set; }

        public NavigationContext NavigationContext { get; set; }

        public string NavigationUrl { get; set; }
    }
}
