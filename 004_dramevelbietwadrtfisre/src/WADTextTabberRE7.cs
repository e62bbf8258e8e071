/*
 * Regex bound to one pattern that captures the character right after a run of word characters and
 * punctuation.
 */
using System;
using System.Security.Permissions;
using System.Text.RegularExpressions;

namespace dramevel.bi.et.wad.rtfis.re {
	public class WADTextTabberRE7 : Regex
	{
		/// <summary>
		/// The dot skips newlines, so `w:t` captures t, but a newline after `w:` gives no match
		/// there.
		/// </summary>
		private const string PatternText = "\\w+[:;.](.)";

		public WADTextTabberRE7()
			: base(PatternText, RegexOptions.None, Regex.InfiniteMatchTimeout)
		{
		}

		public WADTextTabberRE7(TimeSpan timeout)
			: base(PatternText, RegexOptions.None, timeout)
		{
		}
	}
}
