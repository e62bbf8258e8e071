using System;
using dramevel.nw.nwbc.model.api.runtime;

namespace dramevel.nw.nwbc.runtime.implementation
{
    /// <summary>One visited page or transaction of the history database.</summary>
    public class HistoryItem
    {
        public long Id { get; set; }

        public string Title { get; set; }

        public string Url { get; set; }

        public CanvasAppType Type { get; set; }

        /// <summary>System id and client of a GUI entry, "SID,client".</summary>
        public string SystemInfo { get; set; }

        public string PostBody { get; set; }

        public string FavIconPath { get; set; }

        public string FavIconBase64 { get; set; }

        public DateTime Timestamp { get; set; }

        public override string ToString() => Timestamp + " " + Title + " " + Url;
    }
}
