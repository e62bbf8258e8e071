/*
 * Parses an HTML file with the external SAPKWHTMLPARSER component and keeps its hyperlink URLs,
 * its distinct component references and its page title in instance fields. Call Parse first; the
 * getters then hand back that state. A second Parse on the same instance adds to the existing
 * lists instead of replacing them. Hyperlink only holds one URL string.
 */
using System;
using System.Collections.Generic;
namespace Kwt {
    class Hyperlink {
        private String url;
        public Hyperlink(String pUrl) {
            url = pUrl;
        }
        public String GetUrl() {
            return url;
        }
    }
    class KwLinks {
        /// <summary>
        /// One static trace channel is shared by every KwLinks instance.
        /// </summary>
        private static KwtTrace trace = KwtTrace.GetInstance("KwLinks");
        private List<String> links = new List<String>();
        private List<String> components = new List<String>();
        private String title;
        /// <summary>
        /// Returns false if the parser cannot be created or any step throws; lists filled
        /// before the failure keep their entries and the title may stay null.
        /// </summary>
        public bool Parse(String path) {
            String method = "Parse";
            trace.Path(method, KwtConst.ENTERED);
            bool result = true;
            try {
                SAPKWHTMLPARSER.HTMLParser parser = new SAPKWHTMLPARSER.HTMLParser();
                // These placeholders are replaced through the ref arguments. If either result is
                // not a String array, the cast in its loop throws and Parse returns false.
                object urlReferences = new object();
                object componentReferences = new object();
                ((SAPKWHTMLPARSER.IHTMLParser)parser).getURLReferences(path, ref urlReferences, ref componentReferences, false, true);
                trace.Log(method, "Hyperlinks:");
                // Links are added as returned, so duplicates stay.
                foreach (String link in (String[])urlReferences) {
                    links.Add(link);
                    trace.Log(method, link);
                }
                foreach (String component in (String[])componentReferences) {
                    // Contains does a linear scan, which also skips components already stored by
                    // an earlier Parse call.
                    if (!components.Contains(component)) {
                        components.Add(component);
                        trace.Log(method, component);
                    }
                }
                title = parser.getTitle();
                trace.Log(method, "Title: " + title);
            } catch (Exception ex) {
                result = false;
                trace.TraceThrowable(method, ex);
            }
            trace.Path(method, KwtConst.LEFT);
            return result;
        }
        public String GetTitle() {
            return title;
        }
        public List<String> GetLinks() {
            // Returns the live list, so changes made by callers affect this instance.
            return links;
        }
        public List<String> GetComponents() {
            return components;
        }
    }
}
