namespace dramevel.nw.nwbc.core.implementation
{
    using dramevel.nw.nwbc.util.trace.ambit;

    /// \cond INTERNAL_DOC
    /// 
    /// <summary>
    /// Contains the code ambits of the package
    /// </summary>
    /// 
    /// \endcond INTERNAL_DOC

    public partial class Ambits
    {
 		/// \cond INTERNAL_DOC

        #region Nested class Shell

        /// <summary>
        /// Contains the code ambits of the root package
        /// </summary>
        
        internal class Shell : Ambit
        {
            // Empty Body
        }

        #endregion

        #region Nested class UiUtil

        /// <summary>
        /// Contains the code ambits of the util.ui package
        /// </summary>
 
        internal class UiUtil : Shell
        {
            // Empty Body
        }

        #endregion

        #region Nested class WindowManager

        /// <summary>
        /// Contains the code ambits of the WindowManager package
        /// </summary>
        
        internal class WindowManager : Shell
        {
            // Empty Body
        }

        #endregion

        #region Nested class Canvas

        /// <summary>
        /// Contains the code ambits of the Canvas package
        /// </summary>
        
        internal class Canvas : Shell
        {
            // Empty Body
        }

        #endregion

        #region Nested class Browser

        /// <summary>
        /// Contains the code ambits of the Canvas.Browser package
        /// </summary>
        
        internal class Browser : Canvas
        {
            // Empty Body
        }

        #endregion

        #region Nested class SapGui

        /// <summary>
        /// Contains the code ambits of the Canvas.SapGui package
        /// </summary>

        internal class SapGui : Canvas
        {
            // Empty Body
        }

        #endregion

        #region Nested class Taskbar

        /// <summary>
        /// Contains the code ambits of the Taskbar package
        /// </summary>
        
        internal class Taskbar : Shell
        {
            // Empty Body
        }

        #endregion

        #region Nested class UserAction

        /// <summary>
        /// Contains the code ambits of the UserAction package
        /// </summary>

        internal class UserAction : Shell
        {
            // Empty Body
        }

        #endregion

        #region Nested class WindowLifecycle

        /// <summary>
        /// Contains the code ambits of the WindowLifecycle package
        /// </summary>

        internal class WindowLifecycle : Shell
        {
        }

        #endregion

        /// \endcond INTERNAL_DOC
    }
}
