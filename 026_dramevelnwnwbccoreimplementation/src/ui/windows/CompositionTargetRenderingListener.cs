using System;
using System.Windows.Media;

namespace dramevel.nw.nwbc.core.implementation.ui.windows
{
    /// <summary>
    /// Passes on the frames WPF renders (CompositionTarget.Rendering) while listening, so a window
    /// can follow an animation frame by frame.
    /// </summary>
    internal class CompositionTargetRenderingListener : IDisposable
    {
        private bool _listening;

        public event EventHandler Rendering;

        public void StartListening()
        {
            if (!_listening)
            {
                CompositionTarget.Rendering += OnRendering;
                _listening = true;
            }
        }

        public void StopListening()
        {
            if (_listening)
            {
                CompositionTarget.Rendering -= OnRendering;
                _listening = false;
            }
        }

        private void OnRendering(object sender, EventArgs e) => Rendering?.Invoke(this, e);

        public void Dispose() => StopListening();
    }
}
