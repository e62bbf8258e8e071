using System;

namespace dramevel.nw.nwbc.model.api
{
    /// <summary>Shows the statuses of a shell window (its busy cursor and status text).</summary>
    public interface IUiStatusHandler
    {
        void Started(UiStatus status);

        void Finished(UiStatus status);
    }

    /// <summary>
    /// A status of a shell window while work runs for it (e.g. "connecting"): shown from its creation until it is
    /// finished or disposed. The shell registers the handler that shows it.
    /// </summary>
    public class UiStatus : IDisposable
    {
        private bool _finished;

        public UiStatus(CanvasWindowId canvasWindowId, string translatedMessage)
        {
            CanvasWindowId = canvasWindowId;
            TranslatedMessage = translatedMessage;
            Handler?.Started(this);
        }

        public static IUiStatusHandler Handler { get; set; }

        public CanvasWindowId CanvasWindowId { get; set; }

        public string TranslatedMessage { get; set; }

        public void Finished()
        {
            if (!_finished)
            {
                _finished = true;
                Handler?.Finished(this);
            }
        }

        public void Dispose()
        {
            Finished();
        }

        public override string ToString()
        {
            return CanvasWindowId + ": " + TranslatedMessage;
        }
    }
}
