using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData
{
    /// <summary>
    /// Represents a list of relationships.
    /// </summary>
    public class RelationshipCollection : ObservableCollection<Relationship>
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="RelationshipCollection"/> class
        /// </summary>
        public RelationshipCollection() : base()
        {            
        }
    }
    /// <summary>
    /// A parent-child link is stored twice, once on each screen, so both sides must be removed
    /// together to keep the two lists consistent.
    /// </summary>
    public static class RelationshipHelper
    {
        /// <summary>
        /// Remove parent-child relationship
        /// </summary>
        /// <param name="child">child screen</param>
        /// <param name="parent">parent screen</param>
        public static void RemoveParentChildRelationship(Screen child, Screen parent)
        {
            //find and remove the relationship on child
            foreach (Relationship aRelation in child.Relationships)
            {
                if (aRelation.RelationshipType == RelationshipType.Parent && aRelation.RelationTo.Equals(parent))
                {
                    // Removing from the collection invalidates the running enumerator, so the
                    // break right after is required; only the first matching entry is removed.
                    child.Relationships.Remove(aRelation);
                    break;
                }
            }

            //find and remove the relationship on parent
            foreach (Relationship aRelation in parent.Relationships)
            {
                if (aRelation.RelationshipType == RelationshipType.Child && aRelation.RelationTo.Equals(child))
                {
                    // Same rule as above: the loop must stop right after the removal.
                    parent.Relationships.Remove(aRelation);
                    break;
                }
            }
        }
    }
}
