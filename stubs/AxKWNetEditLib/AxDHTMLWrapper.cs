// Stand-in for the KWNetEdit HTML editor ActiveX control (AxKWNetEditLib.AxDHTMLWrapper). A plain WinForms
// control (no AxHost, which needs COM) that loads an HTML file into a text box, lets it be edited and saves it.
using System;
using System.ComponentModel;
using System.IO;
using System.Text;
using System.Windows.Forms;
using KWNetEditLib;

namespace AxKWNetEditLib
{
    public class _IDHTMLWrapperEvents_BeforeSaveEvent { }

    public class _IDHTMLWrapperEvents_AfterSaveEvent { }

    public delegate void _IDHTMLWrapperEvents_BeforeSaveEventHandler(object sender, _IDHTMLWrapperEvents_BeforeSaveEvent e);

    public delegate void _IDHTMLWrapperEvents_AfterSaveEventHandler(object sender, _IDHTMLWrapperEvents_AfterSaveEvent e);

    public class AxDHTMLWrapper : Control, ISupportInitialize
    {
        private readonly TextBox text = new TextBox();
        private string path;
        private Encoding encoding;
        private bool changed;

        public event _IDHTMLWrapperEvents_BeforeSaveEventHandler BeforeSave;
        public event _IDHTMLWrapperEvents_AfterSaveEventHandler AfterSave;

        public AxDHTMLWrapper()
        {
            text.Multiline = true;
            text.ScrollBars = ScrollBars.Both;
            text.WordWrap = false;
            text.Dock = DockStyle.Fill;
            text.TextChanged += (s, e) => { if (path != null) changed = true; };
            Controls.Add(text);
        }

        /// <summary>Persisted control state; the stand-in keeps none.</summary>
        public AxHost.State OcxState { get; set; }

        public int WebAuthMode { get; set; }

        /// <summary>1 while the open document has unsaved changes, else 0.</summary>
        public int DocChanged { get { return changed ? 1 : 0; } }

        /// <summary>readOnly is a COM boolean: -1 true, 0 false.</summary>
        public void OpenDocument(string fileName, int readOnly, string language)
        {
            path = null;
            using (var reader = new StreamReader(fileName, new UTF8Encoding(false), true))
            {
                text.Text = reader.ReadToEnd();
                encoding = reader.CurrentEncoding;
            }
            path = fileName;
            text.ReadOnly = readOnly != 0;
            changed = false;
        }

        /// <summary>With PROMPT and changes the user may cancel: the document then stays open and DocChanged stays 1.</summary>
        public void CloseDocument(DHTMLWRAPPER_SAVEMODE mode)
        {
            if (path == null)
                return;
            if (changed && mode == DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_PROMPT)
            {
                DialogResult answer = MessageBox.Show("Save changes to '" + path + "'?", "KW HTML Editor", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
                if (answer == DialogResult.Cancel)
                    return;
                if (answer == DialogResult.Yes)
                    SaveDocument();
            }
            else if (changed && mode == DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_SAVE)
                SaveDocument();
            path = null;
            text.Text = "";
            changed = false;
        }

        public void SaveDocument()
        {
            if (path == null || text.ReadOnly)
                return;
            BeforeSave?.Invoke(this, new _IDHTMLWrapperEvents_BeforeSaveEvent());
            File.WriteAllText(path, text.Text, encoding);
            changed = false;
            AfterSave?.Invoke(this, new _IDHTMLWrapperEvents_AfterSaveEvent());
        }

        public void ShowUI(bool show)
        {
            Visible = show;
        }

        void ISupportInitialize.BeginInit() { }

        void ISupportInitialize.EndInit() { }
    }
}
