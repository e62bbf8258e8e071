namespace dramevel.nw.nwbc.sapgui_com.api
{
    /// <summary>
    /// The logon details of an RFC destination a GUI navigation goes through: its client and language,
    /// and whether it logs on with the same user as the current connection. Kept here, below the GUI
    /// wrapper, because the navigation context carries it.
    /// </summary>
    public class RfcDestinationDetails
    {
        public string Client { get; set; }

        public string Language { get; set; }

        public bool SameUser { get; set; }

        public override string ToString() => "RfcDestination(client=" + Client + ", language=" + Language + ", sameUser=" + SameUser + ")";
    }
}
