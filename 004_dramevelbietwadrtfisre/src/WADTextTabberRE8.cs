/*
 * Regex bound to one pattern that captures the character following a delimiter that closes a run
 * of text.
 */
using System;
using System.Security.Permissions;
using System.Text.RegularExpressions;

namespace dramevel.bi.et.wad.rtfis.re {
	public class WADTextTabberRE8 : Regex
	{
		/// <summary>
		/// The run may hold colons and extends greedily, so `a:b&gt;c` captures c.
		/// </summary>
		private const string PatternText = "[^<> \\n\\t\"]+[<>:;.\\n\\t](.)";

		public WADTextTabberRE8()
			: base(PatternText, RegexOptions.None, Regex.InfiniteMatchTimeout)
		{
		}

		public WADTextTabberRE8(TimeSpan timeout)
			: base(PatternText, RegexOptions.None, timeout)
		{
		}
	}
}
