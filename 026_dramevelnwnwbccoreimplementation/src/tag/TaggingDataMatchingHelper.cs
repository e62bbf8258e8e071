/*
 * Matches strings against simple '*' wildcard patterns. Each distinct pattern is compiled once
 * into a MatchDelegate, which is chosen by how many '*'-separated parts the pattern has. That
 * delegate is kept in a static cache keyed by the pattern text, so later calls with the same
 * pattern skip the parsing. The filter objects capture the pattern parts when they are built and
 * then ignore the pattern argument they receive on each call.
 */
using System;
using System.Collections.Generic;


namespace dramevel.nw.nwbc.core.implementation.tag
{
    
    public class TaggingDataMatchingHelper
    {
        public delegate bool MatchDelegate(string input, string matchingPattern);

        /// <summary>
        /// Shared by all callers for the life of the process; it holds one entry for each distinct
        /// non-null pattern that has been passed to Match.
        /// </summary>
        static Dictionary<string, MatchDelegate> filters = new Dictionary<string, MatchDelegate>(); 


        /// <summary>
        /// Looks up if data matches certain args
        /// And adds them to filter List
        /// </summary>
        /// <param name="input"> Data, that must be checked</param>
        /// <param name="matchingPattern">Pattern to match</param>
        public static bool Match(string input, string matchingPattern)
        {
            // A null pattern matches only a null input, and a null input matches no non-null
            // pattern. Null is never used as a key in the cache.
            if (matchingPattern == null)
            {
                return input == null;
            }
            if (input == null)
            {
                return false;
            }
            if (filters.ContainsKey(matchingPattern))
            {
                return filters[matchingPattern](input, matchingPattern);
            }
            // On the first use of a pattern, it is parsed, cached, and then applied.
            MatchDelegate matchDelegate = SimpleMatchDelegates.MatchingDelegate(matchingPattern);
            filters.Add(matchingPattern, matchDelegate);
            return matchDelegate(input, matchingPattern);
        }

        protected static class SimpleMatchDelegates
        {
            public static MatchDelegate MatchingDelegate(string matchingPattern)
            {
                switch (matchingPattern)
                {
                    case "":
                        return Empty;
                    case "*":
                    case "**":
                        return Any;
                    default:

                        // The pattern is split on the '*' character, so n stars give n+1 parts,
                        // and some of those parts may be empty.
                        String[] StarParts = matchingPattern.Split(@"*"[0]);

                        switch (StarParts.Length)
                        {
                            case 1:
                                return CheckIfEqual;
                            case 2:
                                // One star splits the pattern in two: "*abc" becomes an ends-with
                                // test, "abc*" a starts-with test, and "ab*yz" requires both the
                                // prefix and the suffix.
                                if (string.IsNullOrEmpty(StarParts[0]))
                                    return new EndsWithFilter(StarParts[1]).EndsWith;

                                return string.IsNullOrEmpty(StarParts[1]) ? 
                                    new StartsWithFilter(StarParts[0]).StartsWith :
                                    new MiddleFilter(StarParts[0], StarParts[1]).Middle;

                            default:
                                // Two or more stars give three or more parts; for example "a*b*c"
                                // becomes ["a","b","c"].
                                return new DefaultFilter(StarParts).Default;
                        }
                }
            }

            public static bool Any(string input, string matchingPattern)
            {
                return true;
            }
            
            public static bool CheckIfEqual(string input, string matchingPattern)
            {
                return input.Equals(matchingPattern);
            }

            public static bool Empty(string input, string matchingPattern)
            {
                return input.Length == 0;
            }

            class MiddleFilter
            {
                private string StartWidth { get; set; }
                private string EndWidth { get; set; }


                public MiddleFilter(string startWidth, string endWidth)
                {
                    StartWidth = startWidth;
                    EndWidth = endWidth;
                }

                public bool Middle(string input, string matchingPattern)
                {
                    return input.StartsWith(StartWidth) && input.EndsWith(EndWidth);
                }
            }

            class StartsWithFilter
            {
                private string StartWidth { get; set; }

                public StartsWithFilter(string startWidth)
                {
                    StartWidth = startWidth;
                }

                public bool StartsWith(string input, string matchingPattern)
                {
                    return input.StartsWith(StartWidth);
                }
            }

            class EndsWithFilter
            {
                private string EndsWidth { get; set; }

                public EndsWithFilter(string endWidth)
                {
                    EndsWidth = endWidth;
                }

                public bool EndsWith(string input, string matchingPattern)
                {
                    return input.EndsWith(EndsWidth);
                }
            }

            class DefaultFilter
            {
                private String[] Parts { get; set; }


                public DefaultFilter(String[] parts)
                {
                    Parts = parts;
                }

                public bool Default(string input, string matchingPattern)
                {

                    // With parts ["a","b","c"] and input "axbyc", the prefix "a" sets lastPos to
                    // 1. IndexOf("b", 1) returns 2, so lastPos becomes 3. The input then ends with
                    // "c", so the match succeeds. An empty first or last part, as in "*b*", skips
                    // that prefix or suffix test.
                    int lastPos = 0;
                    if (!String.IsNullOrEmpty(Parts[0]))
                    {
                        if (!input.StartsWith(Parts[0]))
                        {
                            return false;
                        }
                        lastPos = Parts[0].Length;
                    }
                    for (int i = 1; i < Parts.Length - 1; i++)
                    {
                        // String.IndexOf throws when the start index is past the end of the
                        // string, so this case returns false before the call.
                        if (lastPos > input.Length)
                        {
                            return false;
                        }
                        // Each middle part has to appear after the end of the previous match,
                        // which keeps the parts in order.
                        lastPos = input.IndexOf(Parts[i], lastPos);
                        if (lastPos < 0)
                        {
                            return false;
                        }
                        lastPos += Parts[i].Length;
                    }
                    // The last part is checked only as a suffix of the whole input.
                    string lastPart = Parts[Parts.Length - 1];
                    if (!String.IsNullOrEmpty(lastPart) && !input.EndsWith(lastPart))
                    {
                        return false;
                    }
                    return true;
                }
            }
        }
    }
}
