namespace dramevel.nw.nwbc.model.runtime
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// What the launchpad API test page uses: the scripts it runs in a launchpad page (their results come back through
    /// <see cref="TestPageResultReturned"/>) and the readers of the launchpad's application lists.
    /// </summary>
    public interface IFioriTestPageService
    {
        /// <summary>A result a test script reported from the launchpad page.</summary>
        event Action<object> TestPageResultReturned;

        string TestPageGetVersion { get; }

        string TestPageGetUserId { get; }

        string TestPageGetLanguage { get; }

        string TestPageGetTheme { get; }

        string TestPageGetIsWorkzone { get; }

        /// <summary>The script that resolves an intent ("SemanticObject-action?params") in the page of the session.</summary>
        string TestPageResolveIntent(string intent, api.runtime.SessionId sessionId);

        /// <summary>The applications of a work zone site (JSON of the site), by id: title, semanticObject, action, appType, destination.</summary>
        Dictionary<string, Dictionary<string, string>> GetListOfApplicationsFromJson(string json);

        /// <summary>The target mappings of a launchpad (JSON of its start-up service), by key, with the same fields.</summary>
        Dictionary<string, Dictionary<string, string>> GetListOfTargetMappingsFromJson(string json);
    }

    public static partial class RuntimeServices
    {
        public static IFioriTestPageService FioriTestPage { get; set; }
    }
}
