// Stand-in for Word automation (Microsoft.Office.Interop.Word). A plain host: documents are opened from files,
// track Saved, raise the application's before-close/before-save events, and list the absolute URLs found in the
// file as their hyperlinks. There is no window and no editing.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Word
{
    /// <summary>
    /// Opens documents from files and raises the application's before-close and before-save events.
    /// There is no window and no editing.
    /// </summary>
    public enum WdDocumentType { wdTypeDocument = 0, wdTypeTemplate = 1, wdTypeFrameset = 2 }

    public delegate void ApplicationEvents4_DocumentBeforeCloseEventHandler(Document Doc, ref bool Cancel);

    public delegate void ApplicationEvents4_DocumentBeforeSaveEventHandler(Document Doc, ref bool SaveAsUI, ref bool Cancel);

    public class Application
    {
        public event ApplicationEvents4_DocumentBeforeCloseEventHandler DocumentBeforeClose;
        public event ApplicationEvents4_DocumentBeforeSaveEventHandler DocumentBeforeSave;

        public Application() { Documents = new Documents(this); }

        public Documents Documents { get; private set; }

        public bool Visible { get; set; }

        public void Quit() { foreach (Document d in new List<Document>(Documents)) d.Close(); }

        internal bool OnBeforeClose(Document d)
        {
            bool cancel = false;
            DocumentBeforeClose?.Invoke(d, ref cancel);
            return !cancel;
        }

        internal bool OnBeforeSave(Document d)
        {
            bool saveAsUI = false, cancel = false;
            DocumentBeforeSave?.Invoke(d, ref saveAsUI, ref cancel);
            return !cancel;
        }
    }

    public class Documents : Collection<Document>
    {
        private readonly Application app;

        internal Documents(Application app) { this.app = app; }

        public Document Open(string FileName, bool ReadOnly = false)
        {
            var d = new Document(app, Path.GetFullPath(FileName), ReadOnly);
            Add(d);
            return d;
        }
    }

    public class Document
    {
        private readonly Application app;

        internal Document(Application app, string fullName, bool readOnly)
        {
            this.app = app;
            FullName = fullName;
            ReadOnly = readOnly;
            Saved = true;
            // Hyperlinks come from http or https URLs matched in the file's raw text, not from
            // Word's hyperlink fields.
            foreach (Match m in Regex.Matches(File.ReadAllText(fullName), @"https?://[^\s""'<>\x00]+"))
                Hyperlinks.Add(new Hyperlink { Address = m.Value });
        }

        public string FullName { get; private set; }
        public bool ReadOnly { get; private set; }
        public bool Saved { get; set; }
        public Hyperlinks Hyperlinks { get; } = new Hyperlinks();

        public void Save()
        {
            if (ReadOnly)
                throw new IOException("Document is read-only: " + FullName);
            if (app.OnBeforeSave(this))
            {
                // Saving only updates the file's last-write time. Word writes the document's
                // contents.
                File.SetLastWriteTime(FullName, System.DateTime.Now);
                Saved = true;
            }
        }

        public void Close()
        {
            if (app.OnBeforeClose(this))
                app.Documents.Remove(this);
        }
    }

    public class Hyperlinks : Collection<Hyperlink> { }

    public class Hyperlink
    {
        public string Address { get; set; }
    }
}
