/*
 * Computes positions for a tree of nodes so they can be drawn. LayoutTree resets all state and
 * walks the tree depth-first from the root through Place. Place gives leaves the running _nextX
 * cursor from left to right, centres each parent over its first and last child once they are
 * placed, and records the tallest node of each level. Collapsed nodes count as leaves. X and Y
 * only read the results, so LayoutTree must run first; a node that was not placed gets 0 from
 * both.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenmanagerLogic
{
    /// <summary>
    /// Lays out a tree of nodes in levels: the leaves side by side (a wider gap between subtrees
    /// than between single leaves), each parent centred over its children; a level is as high as
    /// its highest node. Positions are measured from the root's level (Y grows away from the root)
    /// and from the left edge.
    /// </summary>
    internal class TreeWalker
    {
        private readonly ITreeNode _root;
        private readonly double _horizontalSpace;
        private readonly double _horizontalSpaceSubtree;
        private readonly double _verticalSpace;
        private readonly VerticalJustification _justification;
        private readonly Dictionary<ITreeNode, double> _x = new Dictionary<ITreeNode, double>();
        private readonly Dictionary<ITreeNode, int> _level = new Dictionary<ITreeNode, int>();
        private readonly List<double> _levelHeights = new List<double>();
        private double _nextX;

        public TreeWalker(ITreeNode root, double horizontalSpace, double horizontalSpaceSubtree, double verticalSpace, VerticalJustification justification)
        {
            _root = root;
            _horizontalSpace = horizontalSpace;
            _horizontalSpaceSubtree = horizontalSpaceSubtree;
            _verticalSpace = verticalSpace;
            _justification = justification;
        }

        public double PxOverallWidth { get; private set; }

        public double PxOverallHeight { get; private set; }

        public void LayoutTree()
        {
            _x.Clear();
            _level.Clear();
            _levelHeights.Clear();
            _nextX = 0;
            if (_root == null)
            {
                return;
            }

            Place(_root, 0);
            // The overall width is the largest right edge of any placed node, so the gap added
            // after the last leaf is not counted.
            PxOverallWidth = _x.Max(p => p.Key.TreeWidth + p.Value);
            // Level heights plus one vertical gap between each pair of levels; for levels of 20
            // and 30 with a gap of 10 this gives 60.
            PxOverallHeight = _levelHeights.Sum() + _verticalSpace * Math.Max(0, _levelHeights.Count - 1);
        }

        private IList<ITreeNode> ChildrenOf(ITreeNode node) =>
            node.Collapsed || node.TreeChildren == null ? new List<ITreeNode>() : node.TreeChildren.ToList();

        private void Place(ITreeNode node, int level)
        {
            // Levels start at 0 and are only added in order, so the list index always matches the
            // level.
            _level[node] = level;
            if (_levelHeights.Count <= level)
            {
                _levelHeights.Add(0);
            }

            _levelHeights[level] = Math.Max(_levelHeights[level], node.TreeHeight);
            IList<ITreeNode> children = ChildrenOf(node);
            if (children.Count == 0)
            {
                _x[node] = _nextX;
                // The cursor moves past the leaf plus the normal gap, which makes that gap the
                // default distance to the next node.
                _nextX += node.TreeWidth + _horizontalSpace;
                return;
            }

            for (int i = 0; i < children.Count; i++)
            {
                // A subtree is set apart from its neighbours by the wider gap.
                if (i > 0 && (ChildrenOf(children[i]).Count > 0 || ChildrenOf(children[i - 1]).Count > 0))
                {
                    // The normal gap was already added after the previous node, so only the
                    // difference is added here, which gives the full subtree gap.
                    _nextX += _horizontalSpaceSubtree - _horizontalSpace;
                }

                Place(children[i], level + 1);
            }

            ITreeNode first = children[0];
            ITreeNode last = children[children.Count - 1];
            // The centre of the span covered by the children; with the first at 0 and the last at
            // 50 and 20 wide, it is 35.
            double centre = (_x[first] + _x[last] + last.TreeWidth) / 2;
            // A parent 30 wide is then placed at 20; clamping at 0 keeps a parent wider than its
            // children from going past the left edge.
            _x[node] = Math.Max(0, centre - node.TreeWidth / 2);
            // Moves the cursor past a parent wider than its children, so the next sibling does not
            // overlap it.
            _nextX = Math.Max(_nextX, _x[node] + node.TreeWidth + _horizontalSpace);
        }

        public double X(ITreeNode node) => _x.TryGetValue(node, out double x) ? x : 0;

        public double Y(ITreeNode node)
        {
            if (!_level.TryGetValue(node, out int level))
            {
                return 0;
            }

            double y = 0;
            for (int i = 0; i < level; i++)
            {
                // Each level above adds its height and the vertical gap.
                y += _levelHeights[i] + _verticalSpace;
            }

            double free = _levelHeights[level] - node.TreeHeight;
            // The free space is the part of the level the node does not fill; for a level 40 high
            // and a node 30 high, center adds 5, bottom adds 0, and any other value adds 10.
            return y + (_justification == VerticalJustification.center ? free / 2 : _justification == VerticalJustification.bottom ? 0 : free);
        }
    }
}
