namespace dramevel.nw.nwbc.runtime.implementation.demo
{
    /// <summary>
    /// Whether the shell runs against simulated back ends (demo and test runs): then it shows no dialogs that would
    /// wait for a user.
    /// </summary>
    public class BackendSimulator
    {
        public static BackendSimulator Instance { get; } = new BackendSimulator();

        public bool UseBackendSimulator { get; set; }
    }
}
