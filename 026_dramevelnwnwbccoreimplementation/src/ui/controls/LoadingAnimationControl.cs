using System.Windows.Controls;

namespace dramevel.nw.nwbc.core.implementation.ui.controls
{
    /// <summary>Base of the loading animations a canvas shows while a page loads.</summary>
    public abstract class LoadingAnimationControl : UserControl
    {
        public abstract bool IsPLaying { get; }

        public abstract void Play();

        public abstract void Stop();
    }
}
