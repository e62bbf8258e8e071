using System.Windows.Forms;

namespace Kwt
{
  /// <summary>
  /// A node of the document tree: a document, a component or a component file. The image is the key of the
  /// node's icon, the loio its key in the tree, the description its tool tip.
  /// </summary>
  class KxfItem : TreeNode
  {
    public KxfItem(bool hasChildren, string image, string text, string loio, string description, bool isDocument, bool isComponent, bool isComponentFile)
      : base(text)
    {
      this.ImageKey = image;
      this.SelectedImageKey = image;
      this.Name = loio;
      this.ToolTipText = description;
    }
  }
}
