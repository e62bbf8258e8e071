/*
 * Holds tree nodes in insertion order, readable by index, by enumeration or reversed, with the
 * first and last entries exposed as the leftmost and rightmost node.
 */
using System.Collections;
using System.Collections.Generic;
using dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenmanagerLogic;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData
{
    public class TreeNodeGroup : IEnumerable<ITreeNode>
    {
        private List<ITreeNode> _col = new List<ITreeNode>();  

        public int Count
        {
            get { return _col.Count; }
        }

        public ITreeNode this[int index]
        {
            get { return _col[index]; }
        }

        /// <summary>
        /// Appends at the end, so insertion order is left-to-right order; duplicates are not
        /// rejected.
        /// </summary>
        public void Add(ITreeNode tn)
        {
            _col.Add(tn);
        }

        public bool Contains(ITreeNode tn)
        {
            return _col.Contains(tn);
        }

        /// <summary>
        /// Removes only the first occurrence and does nothing if the node is absent.
        /// </summary>
        public void Remove(ITreeNode tn)
        {
            _col.Remove(tn);
        }

        /// <summary>
        /// Both ends return null for an empty group instead of throwing.
        /// </summary>
        internal ITreeNode LeftMost()
        {
            return _col.Count == 0 ? null : _col[0];
        }

        internal ITreeNode RightMost()
        {
            return _col.Count == 0 ? null : _col[_col.Count - 1];
        }

        internal IEnumerable<ITreeNode> Reverse()
        {
            // Reverses a copy, so the stored order stays untouched.
            var reverse = new List<ITreeNode>(_col);
            reverse.Reverse();
            return reverse;
        }

        #region IEnumerable Members

        public IEnumerator<ITreeNode> GetEnumerator()
        {
            return _col.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return _col.GetEnumerator();
        }
        #endregion
    }
}
