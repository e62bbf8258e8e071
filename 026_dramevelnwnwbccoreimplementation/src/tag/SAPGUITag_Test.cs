/*
 * Runs a manual check of tag matching with no asserts: every row of concrete program and screen
 * values is compared with every tag definition row, and each pair that matches on both program and
 * screen is written to the verbose log. Reading that log is the check. A pair that does not match
 * leaves no trace, so a missing line is the only sign that a case failed.
 */
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.core.implementation.tag
{
    public class SAPGUITag_Test
    {
        /// <summary>
        /// Each row is {program pattern, screen pattern, id}. The patterns may hold '*', as in
        /// "A*B*B", and row 15 uses '*' for the screen as well. These rows go as the second
        /// argument of Match, the same slot SAPGUITagServiceEntry.Tags gives to stored tag data.
        /// </summary>
        private static string[][] tagServiceExamples = {
                new string[] { "AABB", "10", "1" },
                new string[] { "AABB", "20", "2" },
                new string[] { "AABB", "10", "3" },
                new string[] { "A*BB", "10", "4" },
                new string[] { "A*BB", "30", "5" },
                new string[] { "A*", "11", "6" },
                new string[] { "A*", "30", "7" },
                new string[] { "*B", "10", "8" },
                new string[] { "*BB", "10", "9" },
                new string[] { "AB*B", "30", "10" },
                new string[] { "*", "10", "11" },
                new string[] { "AABB", "20", "12" },
                new string[] { "AABB", "10", "13" },
                new string[] { "A*BB", "10", "14" },
                new string[] { "*", "*", "15" },
                new string[] { "B*", "11", "16" },
                new string[] { "ABBB*", "30", "17" },
                new string[] { "*BB", "10", "18" },
                new string[] { "A*B*B", "10", "19" },
                new string[] { "*B*A*", "11", "20" },
                new string[] { "*B*Z*B", "20", "21" },
                new string[] { "AAABB", "30", "22" }
            };

        /// <summary>
        /// Each row is {program name, screen number, id}. The ids carry a 'z' prefix so a log line
        /// shows which side each id came from. Two rows have an empty program name.
        /// </summary>
        private static string[][] sapGuiData = {
                new string[] { "AACBB", "10", "z1" },
                new string[] { "AAAAAABB", "20", "z2" },
                new string[] { "AAHZBDB", "10", "z3" },
                new string[] { "ABDSB", "10", "z4" },
                new string[] { "ABBSS", "30", "z5" },
                new string[] { "AAAAAA", "11", "z6" },
                new string[] { "A", "30", "z7" },
                new string[] { "AVBGDDBB", "10", "z8" },
                new string[] { "BBAA", "10", "z9" },
                new string[] { "ABBABDABDDDBB", "30", "z10" },
                new string[] { "", "10", "z11" },
                new string[] { "AABZZZZB", "20", "z12" },
                new string[] { "AZZBZB", "10", "z13" },
                new string[] { "AAAAAABZB", "10", "z14" },
                new string[] { "", "10", "z15" },
                new string[] { "BBBBBBBBBBBBBBBBBBBBBBBBBBBBBBBBBBB", "11", "z16" },
                new string[] { "ABBAAAB", "30", "z17" },
                new string[] { "BBFGAABBB", "10", "z18" },
                new string[] { "BAB", "10", "z19" },
                new string[] { "AAABB", "30", "z20" }
            };

        /// <summary>
        /// Runs all 20 × 22 = 440 pairs in a nested loop, so the log size grows with both tables.
        /// </summary>
        public static void doTest()
        {
            Log.Verbose("--------------------------------- SAPGUI TAG TESTING START ------------------------------");

            foreach (string[] availableSapGuiValue in sapGuiData)
            {
                foreach (string[] tagServiceDef in tagServiceExamples)
                {
                    // The concrete value goes first and the definition second, the same order Tags
                    // uses for screen numbers.
                    bool m1 = TaggingDataMatchingHelper.Match(availableSapGuiValue[0], tagServiceDef[0]);
                    if (m1)
                    {
                        // The screen is only compared once the program name has matched.
                        bool m2 = TaggingDataMatchingHelper.Match(availableSapGuiValue[1], tagServiceDef[1]);
                        if (m1 && m2)
                        {
                            // If definition 22 matches z20, the line reads " Match OK -> 22
                            // vs\tz20 => ['AAABB' -> 'AAABB'] and ['30' -> '30']", giving the
                            // concrete value on the left of each arrow.
                            Log.Verbose(" Match OK -> " + tagServiceDef[2] + "  vs\t" + availableSapGuiValue[2]
                               + " => ['" + availableSapGuiValue[0] + "' -> '" + tagServiceDef[0] + "'] and ['" + availableSapGuiValue[1] + "' -> '" + tagServiceDef[1] + "']");
                        }
                    }
                }
            }
            Log.Verbose("--------------------------------- SAPGUI TAG TESTING END ------------------------------");
        }
    }
}
