namespace dramevel.nw.nwbc.model.api.runtime
{
    /// <summary>The shell's own pages that stand as nodes in the navigation (their node ids: "__" + name + "__").</summary>
    public enum ContentNode
    {
        INDEX_PAGE,
        NEW_TAB_PAGE
    }

    public static class ContentNodeEnum
    {
        /// <summary>The node id of the page, e.g. "__INDEX_PAGE__".</summary>
        public static string GetString(ContentNode node) => "__" + node + "__";
    }
}
