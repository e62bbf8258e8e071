/*
 * Builds a KxfItem, passing loio before description, with flags false, true, false.
 */
namespace Kwt {
    class KxfComponent : KxfItem {
        public KxfComponent(bool hasChildren, string image, string text, string description, string loio) : base(hasChildren, image, text, loio, description, false, true, false) { }
    }
}
