/*
 * Regex bound to one pattern for two adjacent double-quoted attributes, the second with a
 * one-letter name.
 */
using System;
using System.Security.Permissions;
using System.Text.RegularExpressions;

namespace dramevel.bi.et.wad.rtfis.re {
	public class WADTextTabberRE5 : Regex
	{
		/// <summary>
		/// `id="x" v="y"` captures x and y.
		/// </summary>
		private const string PatternText = "[a-zA-Z]+=\"([^\"]*)\" [a-zA-Z]=\"([^\"]*)\"";

		public WADTextTabberRE5()
			: base(PatternText, RegexOptions.None, Regex.InfiniteMatchTimeout)
		{
		}

		public WADTextTabberRE5(TimeSpan timeout)
			: base(PatternText, RegexOptions.None, timeout)
		{
		}
	}
}
