namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData
{
    /// <summary>
    /// Child is explicitly zero, so it is the default value of this type.
    /// </summary>
    public enum RelationshipType
    {
        Child = 0,
        Parent
    }
}
