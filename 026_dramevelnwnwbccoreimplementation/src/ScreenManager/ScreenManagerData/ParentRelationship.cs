namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData
{
    /// <summary>
    /// Represents a relationship that points to the parent of the screen.
    /// </summary>
    public class ParentRelationship : Relationship
    {
        /// <summary>
        /// Initializes an instance of <see cref="ParentRelationship"/> to a specific <see cref="Screen"/> object.
        /// </summary>
        /// <param name="screen">The parent screen this relationship points to.</param>
        public ParentRelationship(Screen screen)
        {
            // The child screen holds this entry; RelationshipHelper removes it by matching the
            // type Parent and the parent screen.
            RelationTo = screen;
            RelationshipType = RelationshipType.Parent;
        }
    }
}
