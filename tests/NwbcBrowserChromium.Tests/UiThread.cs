using System;
using System.Threading;
using System.Windows.Forms;

namespace NwbcBrowserChromium.Tests
{
    /// <summary>A WinForms UI thread with a shown form that hosts one control, as the shell hosts a browser.</summary>
    internal sealed class UiThread : IDisposable
    {
        private readonly Thread _thread;
        private Form _form;

        public UiThread()
        {
            var ready = new ManualResetEventSlim();
            _thread = new Thread(() =>
            {
                _form = new Form { Width = 800, Height = 600 };
                _form.Shown += (sender, e) => ready.Set();
                Application.Run(_form);
            });
            _thread.SetApartmentState(ApartmentState.STA);
            _thread.IsBackground = true;
            _thread.Start();
            ready.Wait(TimeSpan.FromSeconds(30));
        }

        public T Run<T>(Func<T> func) => (T)_form.Invoke(func);

        public void Run(Action action) => _form.Invoke(action);

        /// <summary>Puts the control on the form (creating its window, as showing a browser tab does).</summary>
        public void Show(Control control) => Run(() =>
        {
            control.Dock = DockStyle.Fill;
            _form.Controls.Add(control);
        });

        public void Dispose()
        {
            try
            {
                _form.BeginInvoke((Action)_form.Close);
            }
            catch (InvalidOperationException)
            {
            }
            _thread.Join(TimeSpan.FromSeconds(10));
        }
    }
}
