/*
 * Regex bound to one tag pattern, with no match timeout unless one is passed in.
 */
using System;
using System.Security.Permissions;
using System.Text.RegularExpressions;

namespace dramevel.bi.et.wad.rtfis.re {
	public class WADTextTabberRE4 : Regex
	{
		/// <summary>
		/// `&lt;w:p a="1" b` captures a, 1 and b.
		/// </summary>
		private const string PatternText = "<[a-z:A-Z]+\\s+([a-zA-Z]+)=[\'\"]([^\'\"]*)[\'\"]\\s+(.)";

		public WADTextTabberRE4()
			: base(PatternText, RegexOptions.None, Regex.InfiniteMatchTimeout)
		{
		}

		public WADTextTabberRE4(TimeSpan timeout)
			: base(PatternText, RegexOptions.None, timeout)
		{
		}
	}
}
