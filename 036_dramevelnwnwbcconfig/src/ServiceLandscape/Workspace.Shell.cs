namespace dramevel.nw.nwbc.config.ServiceLandscape
{
    public partial class WorkspaceNode
    {
        /// <summary>
        /// Lists the service in this folder; with <paramref name="addToLandscape"/> the service (a new one, such as a copy)
        /// also joins the local landscape, to be stored with it (listed in a user folder when this one is an admin folder).
        /// </summary>
        public WorkspaceItem AddChildItem(LandscapeService service, bool addToLandscape)
        {
            if (!addToLandscape)
            {
                return AddChildItem(service.GUID);
            }
            Landscape.Instance.Local.AddService(service, this);
            return Landscape.Instance.Local.GetWorkspaceItemByServiceId(service.GUID, out _);
        }
    }
}
