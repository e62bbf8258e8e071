namespace dramevel.nw.nwbc.model.api.runtime
{
    /// <summary>
    /// What the status bar of a GUI tab shows: system, client, user, language, program, transaction and
    /// the timing values of the last round trip, each with its label (an empty label means the default).
    /// The GUI session fills it after each request.
    /// </summary>
    public class SapGuiStatusBarInfo
    {
        public string SystemName { get; set; }
        public string SystemNameLabel { get; set; }
        public string Client { get; set; }
        public string ClientLabel { get; set; }
        public string User { get; set; }
        public string UserLabel { get; set; }
        public string Language { get; set; }
        public string Program { get; set; }
        public string ProgramLabel { get; set; }
        public string Transaction { get; set; }
        public string TransactionLabel { get; set; }
        public string ResponseTimeLabel { get; set; }
        public string ResponseTimeValue { get; set; }
        public string InterpretationTimeLabel { get; set; }
        public string InterpretationTimeValue { get; set; }
        public string RoundTripsFlushesLabel { get; set; }
        public string RoundTripsFlushesValue { get; set; }
        public string FlavorNameLabel { get; set; }
        public string FlavorNameValue { get; set; }
    }
}
