/*
 * Filter keeps ERROR and WARN entries together with the lines that follow them without a
 * timestamp, such as the stack trace line. DEBUG and VERB entries are dropped.
 */
using System.Linq;
using Xunit;

namespace NwbcUtil.Tests
{
    public class LogParserTests
    {
        [Fact]
        public void FilterKeepsErrorAndWarningEntriesWithTheirFollowingLines()
        {
            string[] trace =
            {
                "2026-01-02 10:00:00.000 DEBUG [Main] starting",
                "2026-01-02 10:00:01.000 ERROR [Main] failed - Exception: System.IO.IOException: disk",
                "   at Program.Main()",
                "2026-01-02 10:00:02.000 VERB  [Main] detail",
                "2026-01-02 10:00:03.000 WARN  [UI] slow",
            };

            var kept = dramevel.nw.nwbc.util.LogParser.LogParser.Filter(trace).ToArray();

            // The kept lines keep their original order and text.
            Assert.Equal(new[] { trace[1], trace[2], trace[4] }, kept);
        }
    }
}
