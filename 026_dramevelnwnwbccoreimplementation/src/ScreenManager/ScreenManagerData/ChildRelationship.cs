namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData
{
    /// <summary>
    /// Represents a relationship that points to the children of the screen.
    /// </summary>
    public class ChildRelationship : Relationship
    {
        /// <summary>
        /// Initializes an instance of <see cref="ChildRelationship"/> to a specific <see cref="Screen"/> object.
        /// </summary>
        /// <param name="screen">The child screen this relationship points to.</param>
        public ChildRelationship(Screen screen)
        {
            // The parent screen holds this entry; RelationshipHelper removes it by matching the
            // type Child and the child screen.
            RelationTo = screen;
            RelationshipType = RelationshipType.Child;
        }
    }
}
