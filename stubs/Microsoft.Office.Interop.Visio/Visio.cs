// Stand-in for Visio automation (Microsoft.Office.Interop.Visio). A plain host: documents are opened from files
// (each counts as one window), track Saved, raise their before-close/before-save events, and list the absolute URLs
// found in the file as the hyperlinks of one shape on one page. There is no window and no editing.
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Visio
{
    public enum VisDocVersions { visVersionUnsaved = 0, visVersion50 = 327680, visVersion140 = 917504 }

    public enum VisOpenSaveArgs { visOpenRO = 2, visOpenMinimized = 16, visOpenDontList = 8 }

    public delegate void EDocument_BeforeDocumentCloseEventHandler(Document doc);

    public delegate void EDocument_BeforeDocumentSaveEventHandler(Document doc);

    public class Application
    {
        public Application() { Documents = new Documents(); }

        public Documents Documents { get; private set; }

        /// <summary>One window per open document.</summary>
        public Windows Windows { get { return new Windows(Documents.Count); } }

        public bool Visible { get; set; }

        public void Quit() { foreach (Document d in new List<Document>(Documents)) d.Close(); }
    }

    public class Windows
    {
        internal Windows(int count) { Count = count; }
        public int Count { get; private set; }
    }

    public class Documents : Collection<Document>
    {
        public Document Open(string FileName) { return OpenEx(FileName, 0); }

        public Document OpenEx(string FileName, short Flags)
        {
            var d = new Document(this, Path.GetFullPath(FileName), (Flags & (short)VisOpenSaveArgs.visOpenRO) != 0);
            Add(d);
            return d;
        }
    }

    public class Document
    {
        private readonly Documents docs;

        public event EDocument_BeforeDocumentCloseEventHandler BeforeDocumentClose;
        public event EDocument_BeforeDocumentSaveEventHandler BeforeDocumentSave;

        internal Document(Documents docs, string fullName, bool readOnly)
        {
            this.docs = docs;
            FullName = fullName;
            ReadOnly = readOnly;
            Saved = true;
            var shape = new Shape();
            foreach (Match m in Regex.Matches(File.ReadAllText(fullName), @"https?://[^\s""'<>\x00]+"))
                shape.Hyperlinks.Add(new Hyperlink { Address = m.Value });
            var page = new Page();
            page.Shapes.Add(shape);
            Pages = new Pages();
            Pages.Add(page);
        }

        public string FullName { get; private set; }
        public bool ReadOnly { get; private set; }
        public bool Saved { get; set; }
        public Pages Pages { get; private set; }

        public void Save()
        {
            if (ReadOnly)
                throw new IOException("Document is read-only: " + FullName);
            BeforeDocumentSave?.Invoke(this);
            File.SetLastWriteTime(FullName, System.DateTime.Now);
            Saved = true;
        }

        public void Close()
        {
            // The document leaves the collection first, so a handler that counts windows no longer sees it.
            docs.Remove(this);
            BeforeDocumentClose?.Invoke(this);
        }
    }

    public class Pages : Collection<Page> { }

    public class Page
    {
        public Shapes Shapes { get; } = new Shapes();
    }

    public class Shapes : Collection<Shape> { }

    public class Shape
    {
        public Hyperlinks Hyperlinks { get; } = new Hyperlinks();
    }

    public class Hyperlinks : Collection<Hyperlink> { }

    public class Hyperlink
    {
        public string Address { get; set; }
    }
}
