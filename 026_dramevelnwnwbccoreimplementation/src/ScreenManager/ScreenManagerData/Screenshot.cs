using System;
using System.Windows.Media.Imaging;
using System.ComponentModel;
using dramevel.nw.nwbc.core.implementation.util;
using dramevel.nw.nwbc.uiutil.api;

namespace dramevel.nw.nwbc.core.implementation.ScreenManager.ScreenManagerData
{
    /// <summary>
    /// Encapsulates a screen shot.
    /// </summary>
    public class Screenshot : INotifyPropertyChanged, IDisposable
    {
        /// <summary>
        /// TickCount is milliseconds since system start as an int; it wraps to negative values
        /// after about 24.9 days of uptime.
        /// </summary>
        private int _timeStamp = 0;
        private BitmapSource _screenBitmap = null;

        /// <summary>
        /// Captures a screen shot on a specific window.
        /// </summary>
        /// <param name="window">The window to be captured.</param>
        /// <returns>a <see cref="Screenshot"/> instance</returns>
        public static Screenshot CreateScreenshot(IScreenshotWindow window)
        {
            // The constructor is private, so this factory is the only way to get an instance; the
            // time stamp is taken before the bitmap is captured.
            Screenshot shot = new Screenshot();
            shot.ScreenBitmap = CoreUiUtil.GetScreenshot(window);

            return shot;
        }

        private Screenshot()
        {
            _timeStamp = System.Environment.TickCount;
        }

        public void Update(IScreenshotWindow window)
        {
            // The bitmap is replaced, but the time stamp keeps the time of construction.
            ScreenBitmap = CoreUiUtil.GetScreenshot(window);
        }

        /// <summary>
        /// Gets the screen shot.
        /// </summary>
        public BitmapSource ScreenBitmap
        {
            get { return _screenBitmap; }
            private set { _screenBitmap = value; OnPropertyChanged("ScreenBitmap"); }
        }

        public string Titel
        {
            get;
            set;
        }

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;
        private void OnPropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #endregion

        #region dispose pattern

        // Private fields.
        private bool _alreadyDisposed = false;

        //Destructor
        ~Screenshot()
        {
            Dispose(false);
        }

        /// <summary>
        /// Releases all in use resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
        }

        /// <summary>
        /// Releases all in use resources.
        /// </summary>
        /// <param name="isDisposing">Specifies whether the method is triggered by method or garbage collector.</param>
        protected virtual void Dispose(Boolean isDisposing)
        {
            //Execute dispose when it was not called before
            if (!_alreadyDisposed)
            {
                if (isDisposing)
                {
                    // Disposing only drops the bitmap reference. The flag is set only on this
                    // path, so the finalizer never marks the object as disposed.
                    ScreenBitmap = null;
                    _alreadyDisposed = true;
                }
            }
        }

        #endregion
    }
}
