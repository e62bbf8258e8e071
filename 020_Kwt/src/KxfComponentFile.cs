/*
 * Builds a KxfItem, passing loio before description, with flags false, false, true.
 */
namespace Kwt {
    class KxfComponentFile : KxfItem {
        public KxfComponentFile(bool hasChildren, string image, string text, string description, string loio) : base (hasChildren, image, text, loio, description, false, false, true) { }
    }
}
