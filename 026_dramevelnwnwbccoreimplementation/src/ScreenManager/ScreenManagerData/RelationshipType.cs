namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData
{
    /// <summary>
    /// Specify a certain directional type of relationship, i.e. parent or child relationship.
    /// </summary>
    public enum RelationshipType
    {
        /// <summary>
        /// Represents relationship between a screen and its parent screen; 
        /// when a window opens another window.
        /// </summary>
        Parent = 1,
        /// <summary>
        /// Represents relationship between a screen and its child screen;
        /// when a window is opened by another window.
        /// Child is explicitly zero, so it is the default value of this type.
        /// </summary>
        Child = 0
    }
}
