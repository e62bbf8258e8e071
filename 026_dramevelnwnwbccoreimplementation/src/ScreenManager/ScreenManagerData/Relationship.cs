/*
 * Abstract base holding the screen a relationship points to and its kind.
 */
namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData
{
    public abstract class Relationship
    {
        public Screen RelationTo { get; set; }

        public RelationshipType RelationshipType { get; set; }
    }
}
