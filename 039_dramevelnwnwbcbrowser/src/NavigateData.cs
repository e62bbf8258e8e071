namespace dramevel.nw.nwbc.browser
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.InteropServices;
    using System.Text;

    /// <summary>One navigation request: url, target frame, post body and request headers.</summary>
    [ComVisible(true)]
    public interface INavigateData
    {
        string Url { get; set; }
        string TargetFrameName { get; set; }
        byte[] PostData { get; set; }
        Dictionary<string, string> Headers { get; }
        /// <summary>The headers as the browser takes them: "Name: value" lines, each ended by CRLF.</summary>
        string HeaderString { get; }
        void AddHeaders(string headerString);
    }

    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class NavigateData : INavigateData
    {
        public NavigateData()
        {
        }

        public string Url { get; set; }
        public string TargetFrameName { get; set; }
        public byte[] PostData { get; set; }
        public Dictionary<string, string> Headers { get; } = new Dictionary<string, string>();

        public string HeaderString
        {
            get
            {
                var sb = new StringBuilder();
                foreach (var header in Headers)
                {
                    sb.Append(header.Key).Append(": ").Append(header.Value).Append("\r\n");
                }
                return sb.ToString();
            }
        }

        /// <summary>
        /// Takes the "Name: value" lines of a header block (CRLF or LF separated) into Headers; a name given again
        /// replaces the earlier value. Lines without a colon are skipped; null adds nothing.
        /// </summary>
        public void AddHeaders(string headerString)
        {
            if (string.IsNullOrEmpty(headerString))
            {
                return;
            }
            foreach (var line in headerString.Split(new[] { "\r\n", "\n" }, StringSplitOptions.RemoveEmptyEntries))
            {
                var colon = line.IndexOf(':');
                if (colon > 0)
                {
                    Headers[line.Substring(0, colon).Trim()] = line.Substring(colon + 1).Trim();
                }
            }
        }
    }
}
