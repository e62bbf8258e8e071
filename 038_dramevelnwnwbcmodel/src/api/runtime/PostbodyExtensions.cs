namespace dramevel.nw.nwbc.model.api.runtime
{
    public static class PostbodyExtensions
    {
        /// <summary>True for a post body with content (false for none).</summary>
        public static bool IsSet(this Postbody postbody) => postbody != null && postbody.ToString().Length > 0;
    }
}
