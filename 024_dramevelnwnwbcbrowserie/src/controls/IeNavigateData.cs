/*
 * Adds an untyped flags value to the inherited navigation data.
 */
using dramevel.nw.nwbc.browser;

namespace dramevel.nw.nwbc.browser.ie.controls
{
    internal class IeNavigateData : NavigateData
    {
        #region Class members - fields
        /// <summary>
        /// Typed as object, so readers must cast it before using it as anything more specific.
        /// </summary>
        internal object Flags;
        #endregion

        #region Constructors
        public IeNavigateData() : base()
        {
        }
        #endregion
    }
}
