using dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData;
using dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenmanagerLogic;
using Xunit;

namespace NwbcCore.Tests
{
    public class TreeWalkerTests
    {
        private class Node : ITreeNode
        {
            public Node(double width, double height, bool collapsed = false)
            {
                TreeWidth = width;
                TreeHeight = height;
                Collapsed = collapsed;
            }

            public object PrivateNodeInfo { get; set; }
            public TreeNodeGroup TreeChildren { get; } = new TreeNodeGroup();
            public double TreeWidth { get; }
            public double TreeHeight { get; }
            public bool Collapsed { get; }
        }

        [Fact]
        public void PlacesLeavesSideBySideCentresTheParentAndStacksTheLevels()
        {
            var root = new Node(10, 20);
            var left = new Node(10, 30);
            var right = new Node(10, 30, collapsed: true);
            right.TreeChildren.Add(new Node(50, 50));
            root.TreeChildren.Add(left);
            root.TreeChildren.Add(right);

            var walker = new TreeWalker(root, 5, 15, 8, VerticalJustification.top);
            walker.LayoutTree();

            Assert.Equal(0, walker.X(left));
            Assert.Equal(15, walker.X(right));
            Assert.Equal(7.5, walker.X(root));
            Assert.Equal(0, walker.Y(root));
            Assert.Equal(28, walker.Y(left));
            Assert.Equal(25, walker.PxOverallWidth);
            Assert.Equal(58, walker.PxOverallHeight);
        }
    }
}
