/*
 * Runs a one-shot check of a browser plug-in. A background task serves one HTML file from a
 * loopback HttpListener, while the STA main thread creates the control by reflection, hosts it in
 * a form and navigates once the form is shown. The Shown handler also posts form.Close, so the
 * message loop runs only until that queued close is processed. Event handlers record the title and
 * url in locals, and the exit code is 0 only when both were seen. After Application.Run returns,
 * the browser is disposed and the listener stopped, which ends the Serve loop.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;
using dramevel.nw.nwbc.browser;

namespace IeExample
{
    /// <summary>
    /// Loads the IE browser plug-in (assembly NwbcBrowserIE) by name, takes the type that implements IWebBrowserCtrl,
    /// creates it with its parameterless constructor (as the shell's BrowserFactory does), shows its control in a
    /// window, navigates to a local page served on 127.0.0.1 and prints the title and url the control's events report.
    /// </summary>
    internal static class Program
    {
        /// <summary>
        /// ActiveX-based controls and Windows Forms need a single-threaded apartment on the UI
        /// thread.
        /// </summary>
        [STAThread]
        private static int Main(string[] args)
        {
            // The default page sits next to the executable, and a first argument overrides it.
            var page = args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IeExample.page.html");
            var port = FreePort();
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            // The whole file is read once, here, and every request gets the same bytes whatever
            // its path.
            Task.Run(() => Serve(listener, File.ReadAllBytes(page)));

            var assembly = Assembly.Load("NwbcBrowserIE");
            // GetInterface matches by the interface's full name; First throws if no type in the
            // assembly implements it.
            var type = assembly.GetTypes().First(t => t.GetInterface(typeof(IWebBrowserCtrl).ToString()) != null);
            // Needs a public parameterless constructor on the found type.
            var browser = (IWebBrowserCtrl)Activator.CreateInstance(type);
            Console.WriteLine("Created " + type.FullName + " (" + browser.BrowserEngine + ")");

            string title = null, url = null;
            var form = new Form { Text = "IE example", Width = 640, Height = 480 };
            // Assumes the wrapped Control is a Windows Forms control, since the cast throws
            // otherwise.
            var control = (Control)((IControlWrapper)browser).Control;
            control.Dock = DockStyle.Fill;
            form.Controls.Add(control);
            ((INotifyPropertyChanged)browser).PropertyChanged += (s, e) =>
            {
                if (e.PropertyName == "DocumentTitle")
                {
                    title = browser.DocumentTitle;
                    Console.WriteLine("Title changed: " + title);
                }
            };
            browser.NavigationStarting += (s, e) => Console.WriteLine("Navigation starting: " + e.NavigationData.Url);
            browser.NavigationCompleted += (s, e) =>
            {
                url = e.Url;
                Console.WriteLine("Navigation completed: " + e.Url + (e.TopLevel ? " (top level)" : ""));
            };
            browser.DomContentLoaded += (s, e) => Console.WriteLine("Document loaded: " + e.Url);
            browser.NavigationFailed += (s, e) => Console.WriteLine("Navigation failed: " + e.Url + " " + e.StatusCode);
            form.Shown += (s, e) =>
            {
                browser.Navigate("http://127.0.0.1:" + port + "/" + Path.GetFileName(page));
                // Posted to the message queue, so the close runs only after Shown returns and
                // after the messages already queued.
                form.BeginInvoke(new Action(form.Close));
            };
            Application.Run(form);
            browser.Dispose();
            listener.Stop();

            Console.WriteLine("Title: " + title);
            Console.WriteLine("URL: " + url);
            return title != null && url != null ? 0 : 1;
        }

        /// <summary>
        /// Port 0 asks the OS for any free loopback port, and the probe is stopped at once so the
        /// HttpListener can bind that port.
        /// </summary>
        private static int FreePort()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        private static void Serve(HttpListener listener, byte[] content)
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    // GetContext throws once the listener is stopped, and the catch turns that
                    // into the end of the loop.
                    context = listener.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                context.Response.ContentType = "text/html; charset=utf-8";
                context.Response.OutputStream.Write(content, 0, content.Length);
                context.Response.Close();
            }
        }
    }
}
