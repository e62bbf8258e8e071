// Stand-in for PowerPoint automation (Microsoft.Office.Interop.PowerPoint). A plain host: presentations are opened
// from files, track Saved, raise the application's close/before-save events, and list the absolute URLs found in
// the file as the hyperlinks of one slide. There is no window and no editing.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Text.RegularExpressions;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    /// <summary>
    /// Opens presentations from files and raises the application's close and before-save events.
    /// There is no window and no editing.
    /// </summary>
    public enum PpTextStyleType { ppDefaultStyle = 1, ppTitleStyle = 2, ppBodyStyle = 3 }

    public delegate void EApplication_PresentationCloseEventHandler(Presentation Pres);

    public delegate void EApplication_PresentationBeforeSaveEventHandler(Presentation Pres, ref bool Cancel);

    public class Application
    {
        public event EApplication_PresentationCloseEventHandler PresentationClose;
        public event EApplication_PresentationBeforeSaveEventHandler PresentationBeforeSave;

        public Application() { Presentations = new Presentations(this); }

        public Presentations Presentations { get; private set; }

        public MsoTriState Visible { get; set; }

        public void Quit() { foreach (Presentation p in new List<Presentation>(Presentations)) p.Close(); }

        internal void OnClose(Presentation p) { PresentationClose?.Invoke(p); }

        internal bool OnBeforeSave(Presentation p)
        {
            bool cancel = false;
            PresentationBeforeSave?.Invoke(p, ref cancel);
            return !cancel;
        }
    }

    public class Presentations : Collection<Presentation>
    {
        private readonly Application app;

        internal Presentations(Application app) { this.app = app; }

        public Presentation Open(string FileName, MsoTriState ReadOnly = MsoTriState.msoFalse, MsoTriState Untitled = MsoTriState.msoFalse, MsoTriState WithWindow = MsoTriState.msoTrue)
        {
            var p = new Presentation(app, Path.GetFullPath(FileName), ReadOnly == MsoTriState.msoTrue);
            Add(p);
            return p;
        }
    }

    public class Presentation
    {
        private readonly Application app;

        internal Presentation(Application app, string fullName, bool readOnly)
        {
            this.app = app;
            FullName = fullName;
            ReadOnly = readOnly ? MsoTriState.msoTrue : MsoTriState.msoFalse;
            Saved = MsoTriState.msoTrue;
            var slide = new Slide();
            // Every http or https URL matched in the file's raw text becomes a hyperlink, and all
            // of them go on a single slide. PowerPoint reads hyperlinks from the shapes on each
            // slide.
            foreach (Match m in Regex.Matches(File.ReadAllText(fullName), @"https?://[^\s""'<>\x00]+"))
                slide.Hyperlinks.Add(new Hyperlink { Address = m.Value });
            Slides = new Slides();
            Slides.Add(slide);
        }

        public string FullName { get; private set; }
        public MsoTriState ReadOnly { get; private set; }
        public MsoTriState Saved { get; set; }
        public Slides Slides { get; private set; }

        public void Save()
        {
            if (ReadOnly == MsoTriState.msoTrue)
                throw new IOException("Presentation is read-only: " + FullName);
            if (app.OnBeforeSave(this))
            {
                // Saving only updates the file's last-write time. PowerPoint writes the
                // presentation's contents.
                File.SetLastWriteTime(FullName, System.DateTime.Now);
                Saved = MsoTriState.msoTrue;
            }
        }

        public void Close()
        {
            app.OnClose(this);
            app.Presentations.Remove(this);
        }
    }

    public class Slides : Collection<Slide> { }

    public class Slide
    {
        public Hyperlinks Hyperlinks { get; } = new Hyperlinks();
    }

    public class Hyperlinks : Collection<Hyperlink> { }

    public class Hyperlink
    {
        public string Address { get; set; }
    }
}
