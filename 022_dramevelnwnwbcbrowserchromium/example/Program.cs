/*
 * Resolves a page, creates the browser through reflection, hosts it in a form and drives a fixed
 * sequence: navigation starts when the form is shown, the first completed navigation starts a
 * search, and the reported match count closes the form. A 30 second timer closes the form when no
 * match count arrives. The loaded flag, shared by the handlers, becomes the exit code after
 * Application.Run returns and the browser is disposed.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using dramevel.nw.nwbc.browser;
using dramevel.nw.nwbc.browser.search;
using dramevel.nw.nwbc.config;

namespace ChromiumExample
{
    /// <summary>
    /// Creates the Chromium browser control by name, as the shell's BrowserFactory does, shows a local page in a window,
    /// searches a word in it and prints what the control reported. Exit code 0 when the page was loaded.
    /// </summary>
    internal static class Program
    {
        [STAThread]
        private static int Main(string[] args)
        {
            // A given path is made absolute against the current directory; without arguments a
            // sample page is written to the temp folder.
            string page = args.Length > 0 ? Path.GetFullPath(args[0]) : WriteSamplePage();
            IWebBrowserCtrl browser = CreateBrowser(BrowserType.CHROME_BROWSER);
            Console.WriteLine("Created " + browser.GetType().FullName + " (" + browser.BrowserEngine + ", " + browser.BrowserVersion + ")");

            var form = new Form { Text = "Chromium example", Width = 800, Height = 600 };
            // Throws InvalidCastException unless the created browser implements IControlWrapper
            // and its Control is a WinForms Control.
            var control = (Control)((IControlWrapper)browser).Control;
            control.Dock = DockStyle.Fill;
            form.Controls.Add(control);

            bool loaded = false;
            browser.NavigationStarting += (sender, e) => Console.WriteLine("NavigationStarting: " + e.NavigationData.Url);
            browser.NavigationFailed += (sender, e) => Console.WriteLine("NavigationFailed: " + e.Url);
            ((INotifyPropertyChanged)browser).PropertyChanged += (sender, e) =>
            {
                if (e.PropertyName == "DocumentTitle")
                {
                    Console.WriteLine("DocumentTitle: " + browser.DocumentTitle);
                }
            };
            var search = (ISearchUiHandler)browser;
            search.MatchCountChanged += (sender, e) =>
            {
                Console.WriteLine("MatchCountChanged: " + e.MatchCount + " matches of \"browser\"");
                form.Close();
            };
            browser.NavigationCompleted += (sender, e) =>
            {
                Console.WriteLine("NavigationCompleted: " + e.Url + " (ready state " + browser.ReadyState + ", location " + browser.LocationUrl + ")");
                // Only the first completed navigation starts the search, so later completions do
                // not search again.
                if (!loaded)
                {
                    loaded = true;
                    search.Find("browser", new List<MatchOptions>(), true, false);
                }
            };

            // A WinForms timer ticks on the UI thread; 30000 ms bounds the run at 30 seconds.
            var timeout = new Timer { Interval = 30000 };
            timeout.Tick += (sender, e) => form.Close();
            form.Shown += (sender, e) =>
            {
                timeout.Start();
                browser.Navigate(new Uri(page).AbsoluteUri);
            };
            Application.Run(form);
            browser.Dispose();
            // Exit code 0 needs just one completed navigation, even when the timer rather than the
            // search closed the form.
            return loaded ? 0 : 1;
        }

        /// <summary>
        /// As the shell's BrowserFactory: the plug-in assembly is loaded by name, and the browser type whose lowercase
        /// name contains the lowercase description of the configured browser type is created.
        /// </summary>
        private static IWebBrowserCtrl CreateBrowser(BrowserType type)
        {
            // Either [0] index throws when the enum member or its DescriptionAttribute is absent.
            var description = (DescriptionAttribute)typeof(BrowserType).GetMember(type.ToString())[0]
                .GetCustomAttributes(typeof(DescriptionAttribute), false)[0];
            string browserName = description.Description.ToLower();
            // First throws InvalidOperationException when no type in the assembly matches; the
            // name test is a substring test, so the first matching type wins.
            Type browserType = Assembly.Load("NwbcBrowserChromium").GetTypes()
                .First(t => t.GetInterface(typeof(IWebBrowserCtrl).ToString()) != null && t.Name.ToLower().Contains(browserName));
            return (IWebBrowserCtrl)Activator.CreateInstance(browserType);
        }

        private static string WriteSamplePage()
        {
            string path = Path.Combine(Path.GetTempPath(), "nwbc-chromium-example.html");
            File.WriteAllText(path, "<html><head><title>Example page</title></head><body><h1>A local page</h1>" +
                                    "<p>Shown by the Chromium browser control of the shell; the browser stand-in draws its words.</p></body></html>");
            return path;
        }
    }
}
