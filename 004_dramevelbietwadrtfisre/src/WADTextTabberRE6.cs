/*
 * Regex bound to one pattern that matches a word run ended by a colon, semicolon or period.
 */
using System;
using System.Security.Permissions;
using System.Text.RegularExpressions;

namespace dramevel.bi.et.wad.rtfis.re {
	public class WADTextTabberRE6 : Regex
	{
		/// <summary>
		/// Only the punctuation is captured, so `w:` gives a colon.
		/// </summary>
		private const string PatternText = "\\w+([:;.])";

		public WADTextTabberRE6()
			: base(PatternText, RegexOptions.None, Regex.InfiniteMatchTimeout)
		{
		}

		public WADTextTabberRE6(TimeSpan timeout)
			: base(PatternText, RegexOptions.None, timeout)
		{
		}
	}
}
