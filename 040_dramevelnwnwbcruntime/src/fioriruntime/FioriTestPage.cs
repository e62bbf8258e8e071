using System;
using System.Collections;
using System.Collections.Generic;
using System.Web.Script.Serialization;
using dramevel.nw.nwbc.model.api.runtime;
using dramevel.nw.nwbc.model.runtime;

namespace dramevel.nw.nwbc.fioriruntime.core
{
    /// <summary>
    /// The launchpad API test page's service: scripts run in a launchpad page that hand their result to the page's
    /// EPCM (<see cref="windowexternal.FioriEpcmApi.testPageResult"/>), and readers of the launchpad's application lists.
    /// </summary>
    public class FioriTestPageService : IFioriTestPageService
    {
        public static readonly FioriTestPageService INSTANCE = new FioriTestPageService();

        // Runs the expression (a value or a promise) in the page and reports its value, or the error, to the shell.
        private const string ReportScript =
            "Promise.resolve().then(function () {{ return {0}; }})" +
            ".then(function (r) {{ window.external.epcm.testPageResult({1}(typeof r === 'object' ? JSON.stringify(r) : String(r))); }}," +
            " function (e) {{ window.external.epcm.testPageResult({1}'Error: ' + e); }});";

        public event Action<object> TestPageResultReturned;

        public string TestPageGetVersion => Report("sap.ui.version");

        public string TestPageGetUserId => Report("sap.ushell.Container.getUser().getId()");

        public string TestPageGetLanguage => Report("sap.ushell.Container.getUser().getLanguage()");

        public string TestPageGetTheme => Report("sap.ushell.Container.getUser().getTheme()");

        public string TestPageGetIsWorkzone =>
            Report("sap.ushell.Container.getFLPPlatform ? sap.ushell.Container.getFLPPlatform(true) === 'cFLP' : false");

        public string TestPageResolveIntent(string intent, SessionId sessionId)
        {
            string hash = "#" + (intent ?? "").TrimStart('#');
            string resolve = "sap.ushell.Container.getServiceAsync('CrossApplicationNavigation').then(function (s) { return s.isIntentSupported(["
                + new JavaScriptSerializer().Serialize(hash) + "]); })";
            return Report(resolve, sessionId == null ? "" : "'[" + sessionId + "] ' + ");
        }

        /// <summary>Called by the launchpad page (through its EPCM) with the result of a test script.</summary>
        public void ReportResult(object result)
        {
            TestPageResultReturned?.Invoke(result);
        }

        public Dictionary<string, Dictionary<string, string>> GetListOfApplicationsFromJson(string json) =>
            ReadEntries(json, "applications");

        public Dictionary<string, Dictionary<string, string>> GetListOfTargetMappingsFromJson(string json) =>
            ReadEntries(json, "targetMappings");

        private static string Report(string expression, string prefix = "") => string.Format(ReportScript, expression, prefix);

        // The fields of an entry the page shows, and the JSON names they are read from (the first found, at any depth).
        private static readonly KeyValuePair<string, string[]>[] Fields =
        {
            new KeyValuePair<string, string[]>("title", new[] { "title" }),
            new KeyValuePair<string, string[]>("semanticObject", new[] { "semanticObject" }),
            new KeyValuePair<string, string[]>("action", new[] { "action" }),
            new KeyValuePair<string, string[]>("appType", new[] { "appType", "applicationType", "type" }),
            new KeyValuePair<string, string[]>("destination", new[] { "destination", "systemAlias" }),
        };

        /// <summary>The entries of the first object named <paramref name="listName"/> in the JSON, by key.</summary>
        internal static Dictionary<string, Dictionary<string, string>> ReadEntries(string json, string listName)
        {
            var result = new Dictionary<string, Dictionary<string, string>>();
            var serializer = new JavaScriptSerializer { MaxJsonLength = int.MaxValue };
            if (!(FindObject(serializer.DeserializeObject(json ?? "null"), listName) is IDictionary<string, object> list))
            {
                return result;
            }
            foreach (KeyValuePair<string, object> entry in list)
            {
                var fields = new Dictionary<string, string>();
                foreach (KeyValuePair<string, string[]> field in Fields)
                {
                    foreach (string name in field.Value)
                    {
                        if (FindObject(entry.Value, name) is string value)
                        {
                            fields[field.Key] = value;
                            break;
                        }
                    }
                }
                result[entry.Key] = fields;
            }
            return result;
        }

        // The value of the first member called name, searched breadth first through objects and arrays.
        private static object FindObject(object root, string name)
        {
            var queue = new Queue<object>();
            queue.Enqueue(root);
            while (queue.Count > 0)
            {
                object current = queue.Dequeue();
                if (current is IDictionary<string, object> obj)
                {
                    if (obj.TryGetValue(name, out object found))
                    {
                        return found;
                    }
                    foreach (object child in obj.Values)
                    {
                        queue.Enqueue(child);
                    }
                }
                else if (current is IList array)
                {
                    foreach (object child in array)
                    {
                        queue.Enqueue(child);
                    }
                }
            }
            return null;
        }
    }
}
