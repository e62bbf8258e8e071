/*
 * Hosts an ActiveX HTML editing control in a window, opens one document at a time into it, and
 * raises DocumentClose, DocumentBeforeSave and DocumentAfterSave to outside listeners.
 * OpenDocument, or the Open menu handler, sets the shared state fileName, bReadonly and language.
 * For editable documents it also reads the registry class of the file's extension to build a Shell
 * menu of verbs, which StartShellProcess passes to ShellExecute after closing the document in the
 * control. Window position and size are read from a one-line, semicolon-separated .ini file during
 * construction and are written back when an editable session closes. The Exit menu and the
 * window's close button run the same close sequence, and the window stays open while the control
 * reports DocChanged as 1 after the close call.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.IO;
using System.Text;

namespace AllaTia
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// The predefined registry root handle is needed as a pointer, and the unchecked cast lets
        /// 0x80000000, which is above int.MaxValue, become a negative int. KEY_READ is the access
        /// mask passed to every RegOpenKeyEx call below.
        /// </summary>
        public static readonly IntPtr HKEY_CLASSES_ROOT = new IntPtr(unchecked((int)0x80000000));
        public const int KEY_READ = 0x20019;
        /// <summary>
        /// Show commands for ShellExecute; StartShellProcess passes only SW_SHOWNORMAL.
        /// </summary>
        public enum ShowCommands : int
        {
            SW_HIDE = 0,
            SW_SHOWNORMAL = 1,
            SW_NORMAL = 1,
            SW_SHOWMINIMIZED = 2,
            SW_SHOWMAXIMIZED = 3,
            SW_MAXIMIZE = 3,
            SW_SHOWNOACTIVATE = 4,
            SW_SHOW = 5,
            SW_MINIMIZE = 6,
            SW_SHOWMINNOACTIVE = 7,
            SW_SHOWNA = 8,
            SW_RESTORE = 9,
            SW_SHOWDEFAULT = 10,
            SW_FORCEMINIMIZE = 11,
            SW_MAX = 11
        }
        /// <summary>
        /// The caller's save mode is mapped by OpenDocument onto the control's own save-mode enum,
        /// and any value outside these three falls back to prompting.
        /// </summary>
        public enum SaveMode : int
        {
            SAVEMODE_SAVE = 1, /* No Dialog. Save always the document */
            SAVEMODE_NOSAVE = 2, /* No Dialog. Do not Save the modified document */
            SAVEMODE_PROMPT = 3 /* Query the User's Decision */
        }
        public const int ERROR_SUCCESS = 0;
        public const int ERROR_FILE_NOT_FOUND = 2;
        /// <summary>
        /// ShellExecute returns an instance handle as IntPtr, which StartShellProcess casts to int
        /// to test it against the error range.
        /// </summary>
        [DllImport("shell32.dll")]
        private static extern IntPtr ShellExecute(IntPtr hwnd, string lpOperation, string lpFile, string lpParameters, string lpDirectory, ShowCommands nShowCmd);

        /// <summary>
        /// The advapi32 registry functions return a Win32 error code, where zero means success, and
        /// each caller checks that result before using the output.
        /// </summary>
        [DllImport("Advapi32.dll", CharSet = CharSet.Unicode)]
        private static extern int RegOpenKeyEx(IntPtr hKey, [In]String lpSubKey, int ulOptions, int samDesired, out IntPtr phkResult);

        /// <summary>
        /// Passing a null value name reads the key's default value; lpcbData goes in as the buffer
        /// size in bytes and comes back as the size actually needed.
        /// </summary>
        [DllImport("Advapi32.dll", CharSet = CharSet.Unicode)]
        private static extern int RegQueryValueEx(IntPtr hKey, [In] String lpValueName, IntPtr lpReserved, [Out] int lpType, [Out] byte[] lpData, ref Int32 lpcbData);

        /// <summary>
        /// Only the subkey count is requested; every other output is passed as zero or null.
        /// </summary>
        [DllImport("advapi32.dll", CharSet = CharSet.Unicode)]
        static extern Int32 RegQueryInfoKey(IntPtr hKey, [Out] string lpClass, [In] int lpcClass, [Out] int lpReserved, out int lpcSubKeys, [Out] int lpcbMaxSubKeyLen, [Out] int lpcbMaxClassLen, [Out] int lpcValues, [Out] int lpcbMaxValueNameLen, [Out] int lpcbMaxValueLen, [Out] int lpcbSecurityDescriptor, [Out] IntPtr lpftLastWriteTime);

        /// <summary>
        /// Unlike RegQueryValueEx, lpcName here counts characters rather than bytes, which is why
        /// the enumeration loop sizes its buffer at twice that count.
        /// </summary>
        [DllImport("advapi32.dll", CharSet = CharSet.Unicode)]
        static extern Int32 RegEnumKeyEx(IntPtr hKey, int dwIndex, [Out] byte[] lpName, ref Int32 lpcName, [In] int lpReserved, [In]string lpClass, [In] int lpcClass, [Out] IntPtr lpftLastWriteTime);

        [DllImport("advapi32.dll")]
        static extern int RegCloseKey(IntPtr hKey);

        /// <summary>
        /// An empty or whitespace fileName means no document is loaded; the close, save and shell
        /// paths all test for that before touching the file.
        /// </summary>
        private string fileName = "";
        /// <summary>
        /// Path of the .ini file holding window geometry; it is first resolved in the constructor
        /// and later repointed by SetSizeAndLocation.
        /// </summary>
        private string settingsFile;
        /// <summary>
        /// Rebuilt from shell_Items each time AddMenuItemsForShell runs.
        /// </summary>
        private ToolStripItem[] shellMenuItems;
        /// <summary>
        /// Starts true, so closing before any document has been opened uses no-save behaviour and
        /// skips writing window settings.
        /// </summary>
        private bool bReadonly = true;
        /// <summary>
        /// Static, so every Form1 instance shares one list; GetShellItems clears it on each run.
        /// </summary>
        private static List<ShellEntry> shell_Items = new List<ShellEntry>();
        /// <summary>
        /// Set to the file's last write time after each open, save, shell launch and close.
        /// </summary>
        private DateTime lastModified;
        /// <summary>
        /// Kept so that EnableForm can reopen the document with the same language after an external
        /// program has run.
        /// </summary>
        private string language;

        public Form1()
        {
            string appPath = GetApplicationPath();
            if (!string.IsNullOrWhiteSpace(fileName))
            {
                lastModified = File.GetLastWriteTime(fileName);
            }
            // Controls exist only after this call, so every access to menuStrip1 or
            // axDHTMLWrapper1 has to come after it.
            InitializeComponent();
            // The local application-data copy of the settings file is preferred, and the copy next
            // to the executable is used only when that one is missing.
            string appDataPath = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            settingsFile = appDataPath + "\\AllaTia.ini";
            if (!File.Exists(settingsFile))
            {
                settingsFile = appPath + "AllaTia.ini";
            }
            // Besides applying the saved geometry, this also shows the form when the settings file
            // exists.
            GetSizeAndLocation();
            // The control sits 10 pixels below the menu and fills the window; with a 28-pixel menu
            // it starts at 38, and its height is the window height minus 84.
            axDHTMLWrapper1.Top = menuStrip1.Height + 10;
            axDHTMLWrapper1.Left = 0;
            axDHTMLWrapper1.Height = this.Height - 3 * (menuStrip1.Height);
            axDHTMLWrapper1.Width = this.Width - 20;
            axDHTMLWrapper1.WebAuthMode = (int)AuthenticationMode.noNTLMAuthetication;
            this.Text = fileName;
            // The control's save events are forwarded to this form's public events through
            // BeforeSave and axDHTMLWrapper1_AfterSave.
            axDHTMLWrapper1.BeforeSave += new AxKWNetEditLib._IDHTMLWrapperEvents_BeforeSaveEventHandler(BeforeSave);
            axDHTMLWrapper1.AfterSave +=new AxKWNetEditLib._IDHTMLWrapperEvents_AfterSaveEventHandler(axDHTMLWrapper1_AfterSave);
            this.WindowState = FormWindowState.Normal;
        }

        /// <summary>
        /// Each event passes only this form to its handlers, which can then call GetFileName.
        /// </summary>
        public event DocumentCloseEventHandler DocumentClose;
        public event DocumentBeforeSaveEventHandler DocumentBeforeSave;
        public event DocumentAfterSaveEventHandler DocumentAfterSave;

        /// <summary>
        /// Returns false for an empty language, a missing file, or an exception from the control.
        /// The form's document state changes only after the control has opened the new file.
        /// </summary>
        public Boolean OpenDocument(string fn, bool readOnly, SaveMode mode, string lang)
        {
            if (string.IsNullOrWhiteSpace(lang))
            {
                MessageBox.Show("Empty Language. Open Document not possible.", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }
            Boolean ret = true;
            if (File.Exists(fn))
            {
                this.Text = fn;
                KWNetEditLib.DHTMLWRAPPER_SAVEMODE SaveMode;
                switch (mode)
                {
                    case SaveMode.SAVEMODE_NOSAVE:
                        SaveMode = KWNetEditLib.DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_NOSAVE;
                        break;
                    case SaveMode.SAVEMODE_PROMPT:
                        SaveMode = KWNetEditLib.DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_PROMPT;
                        break;
                    case SaveMode.SAVEMODE_SAVE:
                        SaveMode = KWNetEditLib.DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_SAVE;
                        break;
                    default:
                        SaveMode = KWNetEditLib.DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_PROMPT;
                        break;
                }
                try
                {
                    // The document already loaded is closed first, and mode applies only to that
                    // close, not to the document being opened.
                    if(!string.IsNullOrWhiteSpace(fileName))
                    {
                        axDHTMLWrapper1.CloseDocument(SaveMode);
                    }
                    // A read-only open passes -1 to the control and an editable open passes 0.
                    if(readOnly)
                    {
                        axDHTMLWrapper1.OpenDocument(fn, -1, lang);
                    } 
                    else
                    {
                        axDHTMLWrapper1.OpenDocument(fn, 0, lang);
                    }
                }
                catch (Exception)
                {
                    return false;
                }
                fileName = fn;
                bReadonly = readOnly;
                lastModified = File.GetLastWriteTime(fileName);
                language = lang;
                // Shell verbs are offered only for editable documents; the shell menu is disabled
                // for read-only ones.
                if (!readOnly)
                {
                    shellToolStripMenuItem.Enabled = true;
                    GetShellItems();
                    AddMenuItemsForShell();
                }
                else
                {
                    shellToolStripMenuItem.Enabled = false;
                }
            }
            else
            {
                MessageBox.Show("file '" + fn + "' doesn't exist", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                ret = false;
            }
            return (ret);
        }

        /// <summary>
        /// Ignores p and always throws OperationCanceledException.
        /// </summary>
        private void _exit(int p)
        {
            throw new OperationCanceledException();
        }

        /// <summary>
        /// Returns an empty string until a document has been opened.
        /// </summary>
        public string GetFileName()
        {
            return fileName;
        }

        /// <summary>
        /// Copying the delegate to a local means an unsubscribe between the null check and the call
        /// cannot cause a null reference; the same pattern is used by the two save notifiers.
        /// </summary>
        protected virtual void OnDocumentClose()
        {
            var handler = DocumentClose;
            if (handler != null)
            {
                handler(this);
            }
        }

        protected virtual void OnDocumentBeforeSave()
        {
            var handler = DocumentBeforeSave;
            if (handler != null)
            {
                handler(this);
            }
        }

        protected virtual void OnDocumentAfterSave()
        {
            var handler = DocumentAfterSave;
            if (handler != null)
            {
                handler(this);
            }
        }

        /// <summary>
        /// Handles FormClosing. Editable documents are closed with a save prompt and read-only ones
        /// without saving. If DocChanged is still 1 afterwards, the close is cancelled and the
        /// control is kept.
        /// </summary>
        private void QuitForm(object sender, FormClosingEventArgs e)
        {
            int DocSaved = 0;
            if (axDHTMLWrapper1 != null)
            {
                if (!string.IsNullOrWhiteSpace(fileName))
                {
                    KWNetEditLib.DHTMLWRAPPER_SAVEMODE SaveMode;
                    if (!bReadonly)
                    {
                        SaveMode = KWNetEditLib.DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_PROMPT;
                        axDHTMLWrapper1.CloseDocument(SaveMode);
                        DocSaved = axDHTMLWrapper1.DocChanged;
                    }
                    else
                    {
                        SaveMode = KWNetEditLib.DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_NOSAVE;
                        axDHTMLWrapper1.CloseDocument(SaveMode);
                        DocSaved = axDHTMLWrapper1.DocChanged;
                    }
                }
                // Once the document is closed, the control is hidden and the field is nulled,
                // which makes the resize handler and later close attempts skip it.
                if (1 != DocSaved)
                {
                    axDHTMLWrapper1.ShowUI(false);
                    axDHTMLWrapper1= null;
                }
            }
            // When the Exit menu has already nulled the control and called Close, this block runs
            // again with DocSaved at 0, so settings are written and DocumentClose is raised a
            // second time.
            if (1 != DocSaved)
            {
                if (!string.IsNullOrWhiteSpace(fileName))
                {
                    // Brings lastModified in line with the file's current write time on disk.
                    if (lastModified != File.GetLastWriteTime(fileName))
                    {
                        lastModified = File.GetLastWriteTime(fileName);
                    }
                }
                // Window geometry is written only for editable sessions.
                if (!bReadonly)
                {
                    SetSizeAndLocation();
                }
                // Listeners are told about the close only when the close goes ahead.
                OnDocumentClose();
            }
            else
            {
                e.Cancel = true;
            }
        }

        /// <summary>
        /// A failed save is reported in a message box, but lastModified is still refreshed from the
        /// file afterwards.
        /// </summary>
        private void saveToolStripMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                axDHTMLWrapper1.SaveDocument();
            } catch(Exception ex)
            {
                MessageBox.Show(ex.Message, "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            if (!string.IsNullOrWhiteSpace(fileName))
            {
                lastModified = File.GetLastWriteTime(fileName);
            }
        }

        private void BeforeSave(object sender, AxKWNetEditLib._IDHTMLWrapperEvents_BeforeSaveEvent e)
        {
            OnDocumentBeforeSave();
        }

        /// <summary>
        /// Runs the same close sequence as QuitForm, but calls Close itself only when DocChanged is
        /// not 1; otherwise the window simply stays open.
        /// </summary>
        private void exitToolStripMenuItem_Click(object sender, EventArgs e)
        {
            int DocSaved = 0;
            if (axDHTMLWrapper1 != null)
            {
                if (!string.IsNullOrWhiteSpace(fileName))
                {
                    KWNetEditLib.DHTMLWRAPPER_SAVEMODE SaveMode;
                    if (!bReadonly)
                    {
                        SaveMode = KWNetEditLib.DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_PROMPT;
                        axDHTMLWrapper1.CloseDocument(SaveMode);
                        DocSaved = axDHTMLWrapper1.DocChanged;
                    }
                    else
                    {
                        SaveMode = KWNetEditLib.DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_NOSAVE;
                        axDHTMLWrapper1.CloseDocument(SaveMode);
                        DocSaved = axDHTMLWrapper1.DocChanged;
                    }
                }
                if(1 != DocSaved)
                {
                    axDHTMLWrapper1.ShowUI(false);
                    axDHTMLWrapper1 = null;
                }
            }
            if (1 != DocSaved)
            {
                if (!string.IsNullOrWhiteSpace(fileName))
                {
                    if (lastModified != File.GetLastWriteTime(fileName))
                    {
                        lastModified = File.GetLastWriteTime(fileName);
                    }
                }
                if (!bReadonly)
                {
                    SetSizeAndLocation();
                }
                OnDocumentClose();
                Close();
            }
        }

        /// <summary>
        /// Handles both Resize and ResizeEnd. The null check is needed because the close paths null
        /// the control; with a window 1093 pixels wide, the control gets a width of 1073.
        /// </summary>
        private void axDHTMLWrapper1_ChangePosition(object sender, EventArgs e)
        {
            if (axDHTMLWrapper1 == null)
            {
                return;
            }
            axDHTMLWrapper1.Top = menuStrip1.Height + 10;
            axDHTMLWrapper1.Left = 0;
            axDHTMLWrapper1.Height = this.Height - 3 * (menuStrip1.Height);
            axDHTMLWrapper1.Width = this.Width - 20;
        }

        /// <summary>
        /// Returns the executable's folder with its trailing backslash, for example "dir\\app.exe"
        /// becomes "dir\\". It returns "" when the location is empty or has no backslash after its
        /// first character.
        /// </summary>
        private string GetApplicationPath()
        {
            string path = "";
            string appPath = System.Reflection.Assembly.GetExecutingAssembly().Location;
            if (appPath.Length > 0)
            {
                int num = System.Reflection.Assembly.GetExecutingAssembly().Location.LastIndexOf("\\");
                if (num > 0)
                {
                    path = appPath.Remove(num+1);
                }
            }
            return (path);
        }

        /// <summary>
        /// Resolves the extension's class name from the default value of its key under
        /// HKEY_CLASSES_ROOT, then lists the subkeys of that class's "shell" key as verbs. The
        /// result is the registry error of the failing step, or 0; OpenDocument and the Open menu
        /// handler ignore it.
        /// </summary>
        private long GetShellItems()
        {
            int Err= 0;
            IntPtr hKey, hKeySub;
            // The buffer size is in bytes, and since the registry returns UTF-16 text, 255 bytes
            // hold at most 127 characters.
            byte[] lpData = new byte[255]; 
            string sPath = "";
            string sValueName = "";
            string entry = "";

            // Clearing the list before any check means a failed lookup leaves the Shell menu empty
            // instead of showing verbs for a previous file.
            shell_Items.Clear();
            try
            {
                // GetExtension keeps the leading dot, for example ".html", which is the form of
                // the key name looked up under HKEY_CLASSES_ROOT.
                sPath = Path.GetExtension(fileName);
                if (sPath == String.Empty)
                {
                    MessageBox.Show("Shell call impossible: wrong file extension", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return (Err);
                }
            } catch (ArgumentException)
            {
                MessageBox.Show("Shell call impossible: path contains one or more invalid characters", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return (Err);
            }
            Err = RegOpenKeyEx(HKEY_CLASSES_ROOT, sPath, 0, KEY_READ, out hKey);
            if (Err != 0)
            {
                RegCloseKey(hKey);
                MessageBox.Show("Shell call impossible: error accessing registry. Err = " + Convert.ToString(Err), "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return (Err);
            }
            Int32 len = 255;
            // The handle is closed straight after this read, whatever the result, because only the
            // default value is needed from it.
            Err = RegQueryValueEx(hKey, null, IntPtr.Zero, 0, lpData, ref len);
            RegCloseKey(hKey);
            if (Err != 0)
            {
                MessageBox.Show("Shell call impossible: error accessing registry. Err = " + Convert.ToString(Err), "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return (Err);
            }
            if (len > 255)
            {
                MessageBox.Show("Shell call impossible: requested registry value is too long", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return (Err);
            }
            // The whole buffer is decoded, and the text is cut at the first NUL, which drops the
            // terminator and any leftover zero bytes.
            string theValue = Encoding.Unicode.GetString(lpData);
            int indexOfTerminator = theValue.IndexOf("\0");
            if (indexOfTerminator > 255)
            {
                MessageBox.Show("Shell call impossible: requested registry value is too long", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return (Err);
            }
            theValue = theValue.Remove(indexOfTerminator);
            // For example, a class name "htmlfile" gives the key "htmlfile\\shell", whose subkeys
            // are the verbs.
            theValue = theValue + "\\shell";
            Err = RegOpenKeyEx(HKEY_CLASSES_ROOT, theValue, 0, KEY_READ, out hKey);
            if (Err != 0)
            {
                RegCloseKey(hKey);
                MessageBox.Show("Shell call impossible: error accessing registry. Err = " + Convert.ToString(Err), "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return (Err);
            }
            int cntKeys = 0;
            Err = RegQueryInfoKey(hKey, null, 0, 0, out cntKeys, 0, 0, 0, 0, 0, 0, IntPtr.Zero);
            if (Err != 0)
            {
                RegCloseKey(hKey);
                MessageBox.Show("Shell call impossible: error accessing registry. Err = " + Convert.ToString(Err), "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return (Err);
            }
            // Each pass reads one subkey name. Subkeys that fail to read, have names that are too
            // long, or have no label are skipped rather than ending the loop.
            for (int i = 0; i < cntKeys; i++)
            {
                Array.Clear(lpData, 0, lpData.Length);
                // RegEnumKeyEx counts characters, so a limit of 256 characters needs 256 * 2 = 512
                // bytes of buffer.
                Array.Resize(ref lpData, 512);
                len = 256;
                Err = RegEnumKeyEx(hKey, i, lpData, ref len, 0, null, 0, IntPtr.Zero);
                if (Err != 0)
                {
                    continue;
                }
                if (len > 256)
                {
                    continue;
                }
                sValueName = Encoding.Unicode.GetString(lpData);
                indexOfTerminator = sValueName.IndexOf("\0");
                if (indexOfTerminator > 256)
                {
                    continue;
                }
                sValueName = sValueName.Remove(indexOfTerminator);
                // OPEN, EDIT and PRINT, compared case-insensitively, get fixed labels. Every other
                // verb takes its label from the default value of its own subkey.
                if(String.Compare(sValueName, "OPEN",true)!= 0 && String.Compare(sValueName, "EDIT", true) != 0 && String.Compare(sValueName, "PRINT", true) != 0)
                { 
                    string theSubKey = theValue + "\\" + sValueName;
                    Err = RegOpenKeyEx(HKEY_CLASSES_ROOT, theSubKey, 0, KEY_READ, out hKeySub);
                    if (Err != 0)
                    {
                        continue;
                    }
                    len = 255;
                    Array.Clear(lpData, 0, lpData.Length);
                    // The buffer goes back to 255 bytes because len is again a byte count for
                    // RegQueryValueEx.
                    Array.Resize(ref lpData, 255);
                    Err = RegQueryValueEx(hKeySub, null, IntPtr.Zero, 0, lpData, ref len);
                    RegCloseKey(hKeySub);
                    if (Err != 0)
                    {
                        continue;
                    }
                    if (len > 255)
                    {
                        continue;
                    }
                    entry = Encoding.Unicode.GetString(lpData);
                    indexOfTerminator = entry.IndexOf("\0");
                    if (indexOfTerminator > 255)
                    {
                        
                        continue;
                    }
                    entry = entry.Remove(indexOfTerminator);
                }
                else
                {
                    if (String.Compare(sValueName, "OPEN", true) == 0)
                    {
                        // The OPEN verb is shown as "Display", while EDIT and PRINT show the verb
                        // name as found in the registry.
                        entry = "Display";
                    }
                    else
                    {
                        entry = sValueName;
                    }
                }
                // A verb whose label is empty or whitespace gets no menu entry.
                if (!string.IsNullOrWhiteSpace(entry))
                {
                    ShellEntry shell_Entry = new ShellEntry();
                    // The verb name becomes the ShellExecute operation, and the label becomes the
                    // menu text that shellMenuItem_Click matches against.
                    shell_Entry.SetMenuCommand(sValueName);
                    shell_Entry.SetMenuEntry(entry);
                    shell_Items.Add(shell_Entry);
                }
            }
            return (0);
        }


        /// <summary>
        /// Rebuilds the Shell dropdown from shell_Items, one item per entry, with every item wired
        /// to shellMenuItem_Click. Lookup is by menu text, so if two entries share a label, the
        /// first one wins.
        /// </summary>
        private void AddMenuItemsForShell()
        {
            shellToolStripMenuItem.DropDownItems.Clear();
            shellMenuItems = new ToolStripItem[shell_Items.Count];
            for (int i = 0; i < shell_Items.Count; i++)
            {
                shellMenuItems[i] = new ToolStripMenuItem();
                shellMenuItems[i].Name = "shellMenuItems" + Convert.ToString(i);
                shellMenuItems[i].Size = new System.Drawing.Size(40, 22);
                shellMenuItems[i].Text = shell_Items[i].GetMenuEntry();
                shellMenuItems[i].Click += new EventHandler(shellMenuItem_Click);
                shellToolStripMenuItem.DropDownItems.Add(shellMenuItems[i]);
            }
        }


        /// <summary>
        /// Only the first line that does not start with an apostrophe is parsed; a blank line
        /// counts as that line and fails the separator check in ParseLine.
        /// </summary>
        private void GetSizeAndLocation()
        {
            if(File.Exists(settingsFile))
            {
                var allLines = File.ReadLines(settingsFile);
                foreach(var line in allLines)
                {
                    if(!line.StartsWith("'"))
                    {
                        ParseLine(line);
                        break;
                    } 
                }
                this.Show();
            } 
            else
            {
                MessageBox.Show("Settings file doesn't exist", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }


        /// <summary>
        /// Restores a minimized window first, so the saved bounds belong to the normal window
        /// rather than the minimized one. The values are written in the order
        /// Top;Left;Height;Width, which is the order ParseLine expects.
        /// </summary>
        private void SetSizeAndLocation()
        {
            string settings = "100;100;850;1000";
            if (this.WindowState == FormWindowState.Minimized)
            {
                this.WindowState = FormWindowState.Normal;
            }
            settings = Convert.ToString(this.Top) + ";" + Convert.ToString(this.Left) + ";" + Convert.ToString(this.Height) + ";" + Convert.ToString(this.Width);
            string appDataPath = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            // The file is always written to local application data, and settingsFile is repointed
            // there, so later runs read this copy.
            settingsFile = appDataPath + "\\AllaTia.ini";
            try
            {
                File.WriteAllText(settingsFile, settings);
            }
            catch (Exception e)
            {
                MessageBox.Show("Can not save application settings, " + e.Message, "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }


        /// <summary>
        /// Parses "Top;Left;Height;Width" in that order, so "100;200;600;900" gives Top=100,
        /// Left=200, Height=600 and Width=900. A missing separator or an empty first field stops
        /// parsing with a message, and the fields already read remain applied. A non-numeric field
        /// makes Int32.Parse throw, and this method does not catch it.
        /// </summary>
        private void ParseLine(string strString)
        {
            int index = 0;
            int sep = 0;
            int retValue = 0;

            sep = strString.IndexOf(";");
            if (sep <= 0)
            {
                MessageBox.Show("Wrong application settings in the AllaTia.ini file", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
            retValue = Int32.Parse(strString.Substring(index, sep));
            this.Top = retValue;
            strString = strString.Substring(sep + 1, strString.Length - sep - 1);
            sep = strString.IndexOf(";");
            if (sep <= 0)
            {
                MessageBox.Show("Wrong application settings in the AllaTia.ini file", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
            retValue = Int32.Parse(strString.Substring(index, sep));
            this.Left = retValue;
            strString = strString.Substring(sep + 1, strString.Length - sep - 1);
            sep = strString.IndexOf(";");
            if (sep <= 0)
            {
                MessageBox.Show("Wrong application settings in the AllaTia.ini file", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
            retValue = Int32.Parse(strString.Substring(index, sep));
            this.Height = retValue;
            strString = strString.Substring(sep + 1, strString.Length - sep - 1);
            retValue = Int32.Parse(strString);
            this.Width = retValue;
        }

        /// <summary>
        /// The designer hides this menu item. The handler closes the current document with a prompt
        /// and fixes the language to "DE". It always opens the file as editable, and it sets the
        /// document state and the Shell menu before the control opens the file.
        /// </summary>
        private void openToolStripMenuItem_Click(object sender, EventArgs e)
        {
            openFileDialog1.Filter = "(*.html)|*.html|(*.htm)|*.htm";
            if (openFileDialog1.ShowDialog() == DialogResult.OK)
            {
                if(File.Exists(openFileDialog1.FileName))
                {
                    if (!string.IsNullOrWhiteSpace(fileName))
                    {
                        try
                        {
                            axDHTMLWrapper1.CloseDocument(KWNetEditLib.DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_PROMPT);
                        }
                        catch(Exception ex)
                        {
                            MessageBox.Show(ex.Message, "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                    fileName = openFileDialog1.FileName;
                    bReadonly = false;
                    language = "DE";
                    lastModified = File.GetLastWriteTime(fileName);
                    shellToolStripMenuItem.Enabled = true;
                    GetShellItems();
                    AddMenuItemsForShell();
                    try
                    {
                        axDHTMLWrapper1.OpenDocument(fileName, 0, "DE");
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                    this.Text = fileName;
                }
                else
                {
                    MessageBox.Show("file '" + openFileDialog1.FileName + "' doesn't exist", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }

        /// <summary>
        /// Finds the verb by comparing the clicked item's text with each label, using a
        /// case-sensitive comparison, and reports a message when nothing matches.
        /// </summary>
        private void shellMenuItem_Click(object sender, EventArgs e)
        {
            ToolStripMenuItem clickedItem = (ToolStripMenuItem)sender;
            string command = "";
            string entry = clickedItem.Text;
            foreach (var item in shell_Items)
            {
                if (String.Compare(entry, item.GetMenuEntry()) == 0)
                {
                    command = item.GetMenuCommand();
                    break;
                }
            }
            if (command != "")
            {
                StartShellProcess(command);
            }
            else
            {
                MessageBox.Show("call '" + entry + "' failed: empty command", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Closes the document in the control, with a prompt, before the external program touches
        /// the file. It launches the program only when DocChanged is not 1 afterwards, and then
        /// blocks on a modal message box until the user chooses to reload or quit.
        /// </summary>
        private void StartShellProcess(string command)
        {
            if (!string.IsNullOrWhiteSpace(fileName))
            {
                if (File.Exists(fileName))
                {
                    try
                    {
                        axDHTMLWrapper1.CloseDocument(KWNetEditLib.DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_PROMPT);
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                    if (1 != axDHTMLWrapper1.DocChanged)
                    {
                        lastModified = File.GetLastWriteTime(fileName);
                        // ShellExecute returns a value above 32 on success. Values of 32 and below
                        // are error codes, hence the ret < 33 test. SW_SHOWNORMAL is the show
                        // command passed to the launched program.
                        int ret = (int)ShellExecute(IntPtr.Zero, command, fileName, "", "", ShowCommands.SW_SHOWNORMAL);
                        if (ret < 33)
                        {
                            MessageBox.Show("Shell call impossible, Err = " + Convert.ToString(ret), "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                        else
                        {
                            // The editor stays hidden and disabled while the external program
                            // runs, so no edits are made to the document while it is closed in the
                            // control.
                            DisableForm();
                            lastModified = File.GetLastWriteTime(fileName);
                            if (MessageBox.Show("You have launched an external application. If you want to resume your KW HTML Editor session and reload the document please click the button OK", "KW HTML Editor", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) == DialogResult.OK)
                            {
                                EnableForm();
                            }
                            else
                            {
                                // On Cancel, the control is closed and nulled before Close, so
                                // QuitForm skips the control, writes settings for editable
                                // sessions and raises DocumentClose.
                                axDHTMLWrapper1.CloseDocument(KWNetEditLib.DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_PROMPT);
                                axDHTMLWrapper1.ShowUI(false);
                                axDHTMLWrapper1 = null;
                                lastModified = File.GetLastWriteTime(fileName);
                                Close();
                            }
                        }
                    }
                }
                else
                {
                    MessageBox.Show("Shell call impossible: file doesn't exists", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            else
            {
                MessageBox.Show("Shell call impossible: there is no document for editing", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Disables every top-level control, including the menu, and hides the editor.
        /// </summary>
        private void DisableForm()
        {
            foreach (Control c in this.Controls)
            {
                c.Enabled = false;
            }
            axDHTMLWrapper1.Visible = false;
        }

        /// <summary>
        /// Re-enables the controls and reopens the current file as editable (flag 0) in the stored
        /// language. An empty language shows an error and returns early, which leaves the editor
        /// hidden.
        /// </summary>
        private void EnableForm()
        {
            foreach (Control c in this.Controls)
            {
                c.Enabled = true;
            }
            if (!string.IsNullOrWhiteSpace(fileName))
            {
                if (string.IsNullOrWhiteSpace(language))
                {
                    MessageBox.Show("Empty Language. Reload not possible.", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
                else
                {
                    try
                    {
                        axDHTMLWrapper1.OpenDocument(fileName, 0, language);
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
            }
            axDHTMLWrapper1.Visible = true;
            Activate();
        }
        /// <summary>
        /// Forwards the control's AfterSave to this form's DocumentAfterSave event.
        /// </summary>
        private void axDHTMLWrapper1_AfterSave(object sender, AxKWNetEditLib._IDHTMLWrapperEvents_AfterSaveEvent e)
        {
            OnDocumentAfterSave();
        }
    }
}
