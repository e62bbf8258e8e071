namespace dramevel.nw.nwbc.browser.ie.util
{
    using System.Text;

    /// <summary>
    /// A script error of the IE engine: its details come as alternating name and value (e.g. "errorLine", 3,
    /// "errorMessage", "x is undefined").
    /// </summary>
    internal class ScriptErrorMessage
    {
        private readonly object[] _details;

        public ScriptErrorMessage(object[] details)
        {
            _details = details ?? new object[0];
        }

        /// <summary>"name=value, name=value" (a name without value ends the text).</summary>
        public override string ToString()
        {
            var sb = new StringBuilder();
            for (var i = 0; i < _details.Length; i += 2)
            {
                if (sb.Length > 0)
                {
                    sb.Append(", ");
                }
                sb.Append(_details[i]);
                if (i + 1 < _details.Length)
                {
                    sb.Append('=').Append(_details[i + 1]);
                }
            }
            return sb.ToString();
        }
    }
}
