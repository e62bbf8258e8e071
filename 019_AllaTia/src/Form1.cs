/*
 * Hosts an ActiveX HTML editor control in a WinForms window and manages one document at a time
 * through it. OpenDocument or the Open menu closes any current document, opens the new one and,
 * for writable documents, reads the file type's shell verbs from HKEY_CLASSES_ROOT. It reads them
 * through small registry helpers that keep Win32 signatures over Microsoft.Win32.RegistryKey, then
 * turns them into Shell menu entries. Choosing an entry closes the document, launches the verb on
 * the file and pauses the editor until the user reloads or quits. Window bounds are read from and
 * written to one AllaTia.ini line, and close, before-save and after-save notifications are
 * re-raised as the form's own events.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows.Forms;

using KWNetEditLib;

namespace AllaTia
{
    /// <summary>
    /// Shares state across handlers through fileName, bReadonly and language, which together
    /// describe the loaded document. The editor control field is set to null once the document is
    /// finally closed, so handlers that can run after that must check it.
    /// </summary>
    public class Form1 : System.Windows.Forms.Form
    {
        public enum SaveMode
        {
            /// <summary>
            /// Each value maps to the control's save mode of the same name in OpenDocument; any
            /// other value cast to this enum falls back to prompting.
            /// </summary>
            SAVEMODE_SAVE = 0x1,
            SAVEMODE_NOSAVE = 0x2,
            SAVEMODE_PROMPT = 0x3
        }

        /// <summary>
        /// An empty value means no document is loaded; the checks in this class use
        /// IsNullOrWhiteSpace, so a whitespace-only path also counts as none.
        /// </summary>
        private string fileName = "";

        /// <summary>
        /// The constructor prefers the per-user local application data copy and falls back to the
        /// executable's folder; SetSizeAndLocation points this at the per-user copy on every write.
        /// </summary>
        private string settingsFile;
        
        /// <summary>
        /// Passed to RegOpenKeyEx only to keep the Win32 call shape; the helper opens keys with
        /// OpenSubKey(name), which opens them read-only whatever this value is.
        /// </summary>
        public const int KEY_READ = 0x20019;

        public const int ERROR_SUCCESS = 0;

        /// <summary>
        /// Returned by the registry helpers for a missing key or string value, and by ShellExecute
        /// on any launch failure; 2 is below the 33 that StartShellProcess requires for success.
        /// </summary>
        public const int ERROR_FILE_NOT_FOUND = 0x2;

        /// <summary>
        /// A marker rather than a real handle: KeyOf maps it to Registry.ClassesRoot and
        /// RegCloseKey never frees it. The unchecked cast keeps the 0x80000000 bit pattern as a
        /// negative int.
        /// </summary>
        public static readonly System.IntPtr HKEY_CLASSES_ROOT = new System.IntPtr(unchecked((int)0x80000000));

        /// <summary>
        /// Rebuilt by AddMenuItemsForShell, where index i is created from shell_Items[i].
        /// </summary>
        private System.Windows.Forms.ToolStripItem[] shellMenuItems;

        /// <summary>
        /// Being static, the list is shared by every Form1 instance, and each GetShellItems call
        /// clears and refills it.
        /// </summary>
        private static List<ShellEntry> shell_Items = new List<ShellEntry>(); // IMPORTANT: only used internally!!!

        /// <summary>
        /// Refreshed from the file's write time after open, save, close and shell launch.
        /// </summary>
        private DateTime lastModified;

        /// <summary>
        /// Starts true, so until a writable open the close handlers skip writing the window
        /// settings.
        /// </summary>
        private bool bReadonly = true;

        /// <summary>
        /// Kept from the last open so EnableForm can reload the document after a shell launch; the
        /// Open menu always sets it to DE.
        /// </summary>
        private string language;

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.MenuStrip menuStrip1;
        private System.Windows.Forms.ToolStripMenuItem fileToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem saveToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem exitToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem shellToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem openToolStripMenuItem;
        private System.Windows.Forms.OpenFileDialog openFileDialog1;
        /// <summary>
        /// Set to null after the final close in QuitForm, the Exit handler and StartShellProcess;
        /// ChangePosition, QuitForm and the Exit handler test for that.
        /// </summary>
        private AxKWNetEditLib.AxDHTMLWrapper axDHTMLWrapper1;
                
        /// <summary>
        /// Only SW_SHOWNORMAL is passed in this class, and ShellExecute below does not forward
        /// nShowCmd to ProcessStartInfo.
        /// </summary>
        public enum ShowCommands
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

        // shell32/advapi32 are Windows DLLs: these keep the Win32 call shapes over Process and the framework's Registry.
        static IntPtr ShellExecute(IntPtr hwnd, string lpOperation,
        string lpFile, string lpParameters, string lpDirectory, ShowCommands nShowCmd)
        {
            // Runs lpFile through the shell with lpOperation as the verb, for example verb "edit"
            // on the loaded HTML file. Success returns 33 and any exception returns 2, in line
            // with ShellExecute's rule that 32 or less means failure; StartShellProcess tests for
            // this with retVal < 33.
            try
            {
                System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(lpFile, lpParameters) { Verb = lpOperation, WorkingDirectory = lpDirectory, UseShellExecute = true });
                return new IntPtr(33);
            }
            catch (Exception)
            {
                return new IntPtr(ERROR_FILE_NOT_FOUND);
            }
        }

        /// <summary>
        /// Returned when the caller's buffer is too small; the size or length argument then reports
        /// what would have been needed.
        /// </summary>
        private const int ERROR_MORE_DATA = 234;

        /// <summary>
        /// Any handle other than the ClassesRoot marker must be a GCHandle value made by
        /// RegOpenKeyEx and not yet freed by RegCloseKey.
        /// </summary>
        private static Microsoft.Win32.RegistryKey KeyOf(System.IntPtr hKey)
        {
            return hKey == HKEY_CLASSES_ROOT ? Microsoft.Win32.Registry.ClassesRoot : (Microsoft.Win32.RegistryKey)GCHandle.FromIntPtr(hKey).Target;
        }

        /// <summary>
        /// Wraps the opened RegistryKey in a GCHandle and hands out its IntPtr as the handle, so
        /// every successful open must be matched by RegCloseKey to close the key and free the
        /// handle. A missing key gives IntPtr.Zero and ERROR_FILE_NOT_FOUND; ulOptions and
        /// samDesired are not used.
        /// </summary>
        private static int RegOpenKeyEx(System.IntPtr hKey, [global::System.Runtime.InteropServices.InAttribute()] string lpSubKey, int ulOptions, int samDesired, out System.IntPtr phkResult)
        {
            Microsoft.Win32.RegistryKey key = KeyOf(hKey).OpenSubKey(lpSubKey);
            phkResult = key == null ? IntPtr.Zero : GCHandle.ToIntPtr(GCHandle.Alloc(key));
            return key == null ? ERROR_FILE_NOT_FOUND : ERROR_SUCCESS;
        }

        /// <summary>
        /// Reads a string value, where a null name gives the key's default value, and writes it as
        /// UTF-16 with a trailing NUL. Example: "htmlfile" is 8 characters, so 18 bytes, which fits
        /// in 255 and sets lpcbData to 18. A value of 127 or more characters needs 256 or more
        /// bytes, returns ERROR_MORE_DATA and copies nothing. Non-string and missing values both
        /// return ERROR_FILE_NOT_FOUND.
        /// </summary>
        private static int RegQueryValueEx(System.IntPtr hKey, [global::System.Runtime.InteropServices.InAttribute()] string lpValueName, System.IntPtr lpReserved, [global::System.Runtime.InteropServices.OutAttribute()] int lpType, [global::System.Runtime.InteropServices.OutAttribute()] byte[] lpData, ref int lpcbData)
        {
            string value = KeyOf(hKey).GetValue(lpValueName) as string;
            if (value == null)
                return ERROR_FILE_NOT_FOUND;
            byte[] bytes = Encoding.Unicode.GetBytes(value + "\0");
            // The caller's capacity is saved before lpcbData is overwritten with the required byte
            // count, which the caller receives even when the call fails.
            int room = lpcbData;
            lpcbData = bytes.Length;
            if (bytes.Length > room || bytes.Length > lpData.Length)
                return ERROR_MORE_DATA;
            bytes.CopyTo(lpData, 0);
            return ERROR_SUCCESS;
        }

        /// <summary>
        /// Only the subkey count is produced; every other argument is accepted for the Win32 shape
        /// and ignored, and the call always reports success.
        /// </summary>
        private static int RegQueryInfoKey(
                    System.IntPtr hKey,
                    [global::System.Runtime.InteropServices.OutAttribute()] string lpClass,
                    [global::System.Runtime.InteropServices.InAttribute()] int lpcClass,
                    [global::System.Runtime.InteropServices.OutAttribute()] int lpReserved,
                    out int lpcSubKeys,
                    [global::System.Runtime.InteropServices.OutAttribute()] int lpcbMaxSubKeyLen,
                    [global::System.Runtime.InteropServices.OutAttribute()] int lpcbMaxClassLen,
                    [global::System.Runtime.InteropServices.OutAttribute()] int lpcValues,
                    [global::System.Runtime.InteropServices.OutAttribute()] int lpcbMaxValueNameLen,
                    [global::System.Runtime.InteropServices.OutAttribute()] int lpcbMaxValueLen,
                    [global::System.Runtime.InteropServices.OutAttribute()] int lpcbSecurityDescriptor,
                    [global::System.Runtime.InteropServices.OutAttribute()] System.IntPtr lpftLastWriteTime
            )
        {
            lpcSubKeys = KeyOf(hKey).SubKeyCount;
            return ERROR_SUCCESS;
        }

        /// <summary>
        /// Copies the name of subkey dwIndex into lpName as UTF-16 plus a NUL. The room check uses
        /// lpName.Length, and the incoming lpcName is only overwritten: on success with the name's
        /// length without the terminator (for example "open" copies 10 bytes and sets 4), and on
        /// overflow with that length plus one. The subkey list is re-read on every call.
        /// </summary>
        private static int RegEnumKeyEx(
                System.IntPtr hKey,
                int dwIndex,
                [global::System.Runtime.InteropServices.OutAttribute()] byte[] lpName,
                ref int lpcName,
                [global::System.Runtime.InteropServices.InAttribute()] int lpReserved,
                [global::System.Runtime.InteropServices.InAttribute()] string lpClass,
                [global::System.Runtime.InteropServices.InAttribute()] int lpcClass,
                [global::System.Runtime.InteropServices.OutAttribute()] System.IntPtr lpftLastWriteTime
        )
        {
            string[] names = KeyOf(hKey).GetSubKeyNames();
            if (dwIndex >= names.Length)
                return 259; // ERROR_NO_MORE_ITEMS
            byte[] bytes = Encoding.Unicode.GetBytes(names[dwIndex] + "\0");
            if (bytes.Length > lpName.Length)
            {
                lpcName = names[dwIndex].Length + 1;
                return ERROR_MORE_DATA;
            }
            bytes.CopyTo(lpName, 0);
            lpcName = names[dwIndex].Length;
            return ERROR_SUCCESS;
        }

        /// <summary>
        /// Closes the key and frees the GCHandle made by RegOpenKeyEx. IntPtr.Zero from a failed
        /// open and the ClassesRoot marker are both skipped, so the error paths in GetShellItems
        /// can call it without first checking the handle.
        /// </summary>
        private static int RegCloseKey(System.IntPtr hKey)
        {
            if (hKey != IntPtr.Zero && hKey != HKEY_CLASSES_ROOT)
            {
                GCHandle handle = GCHandle.FromIntPtr(hKey);
                ((Microsoft.Win32.RegistryKey)handle.Target).Close();
                handle.Free();
            }
            return ERROR_SUCCESS;
        }


        /// <summary>
        /// Window placement is read before the editor is laid out because the control's bounds are
        /// computed from the form's Height and Width. The constructor also subscribes to the
        /// control's save events so they reach callers as DocumentBeforeSave and DocumentAfterSave.
        /// </summary>
        public Form1()
        {
            string strCurrentDirectory = this.GetApplicationPath();
            if (!String.IsNullOrWhiteSpace(fileName))
            {
                lastModified = File.GetLastWriteTime(fileName);
            }
            // Required for Windows Form Designer support
            this.InitializeComponent();

            // expecting settings file in the user folder
            string myDocStr = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            // GetApplicationPath already ends with the separator, which is why the fallback path
            // below adds none.
            settingsFile = myDocStr + @"\AllaTia.ini";
            if (!File.Exists(settingsFile))
            {
                // expecting settings file in the editor folder
                settingsFile = strCurrentDirectory + @"AllaTia.ini";
            }
            
            // Besides applying the saved bounds, this calls Show when the settings file exists, so
            // the form is shown from inside the constructor.
            this.GetSizeAndLocation();

            // rescale the ocx--------------------------------------
            this.axDHTMLWrapper1.Top = this.menuStrip1.Height + 10;
            this.axDHTMLWrapper1.Left = 0;
            // Same layout as axDHTMLWrapper1_ChangePosition. With a 28-pixel menu and the settings
            // 100;100;850;1000, the control gets Top 38, Height 850 - 84 = 766 and Width 980.
            this.axDHTMLWrapper1.Height = this.Height - (3 * this.menuStrip1.Height);
            this.axDHTMLWrapper1.Width = this.Width-20;

            this.axDHTMLWrapper1.WebAuthMode = 0;

            // fileName is still empty at this point, so the caption stays blank until a document
            // is opened.
            this.Text = fileName;

            this.axDHTMLWrapper1.BeforeSave += new AxKWNetEditLib._IDHTMLWrapperEvents_BeforeSaveEventHandler(this.BeforeSave);

            this.axDHTMLWrapper1.AfterSave += new AxKWNetEditLib._IDHTMLWrapperEvents_AfterSaveEventHandler(this.axDHTMLWrapper1_AfterSave);

            WindowState = FormWindowState.Normal;
        }

        public delegate void DocumentCloseEventHandler(object sender);

        /// <summary>
        /// Raised through OnDocumentClose by QuitForm and the Exit handler once a close has not
        /// been cancelled.
        /// </summary>
        public event DocumentCloseEventHandler DocumentClose;

        public delegate void DocumentBeforeSaveEventHandler(object sender);

        /// <summary>
        /// Raised when the control fires BeforeSave, through the BeforeSave handler.
        /// </summary>
        public event DocumentBeforeSaveEventHandler DocumentBeforeSave;
        
        public delegate void DocumentAfterSaveEventHandler(object sender);

        /// <summary>
        /// Raised when the control fires AfterSave, through axDHTMLWrapper1_AfterSave.
        /// </summary>
        public event DocumentAfterSaveEventHandler DocumentAfterSave;


        /// <summary>
        /// Opens fn in the control after closing the current document with the requested save mode.
        /// Returns false with a message for a blank lang or a missing file, and false without one
        /// if the control throws. In that last case fileName, bReadonly and language keep their old
        /// values, although the caption already shows fn. Writable documents get a Shell menu
        /// rebuilt from the registry, and read-only ones disable it.
        /// </summary>
        public bool OpenDocument(string fn, bool readOnly, SaveMode mode, string lang)
        {
            if (string.IsNullOrWhiteSpace(lang))
            {
                MessageBox.Show("Empty Language. Open Document not possible.", "KW HTML Editor",  MessageBoxButtons.OK , MessageBoxIcon.Error );
                return false;
            }

            bool retVal = true;

            if (File.Exists(fn))
            {
                this.Text = fn;

                KWNetEditLib.DHTMLWRAPPER_SAVEMODE realSaveMode;

                switch (mode)
                {
                    case SaveMode.SAVEMODE_NOSAVE:
                        realSaveMode = KWNetEditLib.DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_NOSAVE;
                        break;

                    case SaveMode.SAVEMODE_PROMPT:
                        realSaveMode = KWNetEditLib.DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_PROMPT;
                        break;

                    case SaveMode.SAVEMODE_SAVE:
                        realSaveMode = KWNetEditLib.DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_SAVE;
                        break;

                    default:
                        realSaveMode = KWNetEditLib.DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_PROMPT;
                        break;
                }

                try
                {
                    // A document is closed only if one is already loaded; on the first open
                    // fileName is still empty.
                    if (!String.IsNullOrWhiteSpace(fileName))
                    {
                        axDHTMLWrapper1.CloseDocument(realSaveMode);
                    }

                    if (readOnly)
                    {
                        // The control is given -1 for a read-only open and 0 for a writable one;
                        // EnableForm reopens with 0.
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
                // These fields are updated only after the control has accepted the file.
                fileName = fn;
                bReadonly = readOnly;
                lastModified = File.GetLastWriteTime(fileName);
                language = lang;
                
                // enable or disable the shell menu
                if (!readOnly)
                {
                    shellToolStripMenuItem.Enabled = true;
                    // GetShellItems must run before AddMenuItemsForShell, which only copies
                    // shell_Items into menu entries.
                    this.GetShellItems();
                    this.AddMenuItemsForShell();
                }
                else
                {
                    shellToolStripMenuItem.Enabled = false;
                }
            }
            else
            {
                MessageBox.Show("file '" + fn + "' doesn't exist", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                retVal = false;
            }

            return retVal;
        }


        private void _exit(int p)
        {
            throw new OperationCanceledException();
        }

        public string GetFileName()
        {
            return fileName;
        }
        
        /// <summary>
        /// Each On* method raises its event only when it has a subscriber, and passes this form as
        /// the sender.
        /// </summary>
        protected virtual void OnDocumentClose()
        {
            if (DocumentClose != null)
                DocumentClose(this);
        }

        protected virtual void OnDocumentBeforeSave()
        {
            if (DocumentBeforeSave != null)
                DocumentBeforeSave(this);
        }

        protected virtual void OnDocumentAfterSave()
        {
            if (DocumentAfterSave != null)
                DocumentAfterSave(this);
        }

        
        /// <summary>
        /// FormClosing handler. A loaded document is closed with prompting if it is writable and
        /// without saving if it is read-only, and a DocChanged value of 1 afterwards cancels the
        /// window close and keeps the control. Otherwise the control is hidden and released, window
        /// bounds are written for writable documents and DocumentClose is raised.
        /// </summary>
        private void QuitForm(object sender, FormClosingEventArgs e)
        {
            int result = 0;
            if (axDHTMLWrapper1 != null)
            {
                if (!String.IsNullOrWhiteSpace(fileName))
                {
                    if (!bReadonly)
                    {
                        KWNetEditLib.DHTMLWRAPPER_SAVEMODE saveMdoe = DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_PROMPT;
                        axDHTMLWrapper1.CloseDocument(saveMdoe);
                        // DocChanged is read after CloseDocument; a value of 1 makes this handler
                        // cancel the close at the end.
                        result = axDHTMLWrapper1.DocChanged;
                    }

                    else
                    {
                        KWNetEditLib.DHTMLWRAPPER_SAVEMODE noSaveMode = DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_NOSAVE;
                        axDHTMLWrapper1.CloseDocument(noSaveMode);

                        result = axDHTMLWrapper1.DocChanged;
                    }
                }
                if (result != 1)
                {
                    axDHTMLWrapper1.ShowUI(false);
                    // Later handlers test for this null, including the second QuitForm pass
                    // triggered by Close in the Exit handler and in StartShellProcess.
                    axDHTMLWrapper1 = null;                    
                }
            }

            if (result != 1)
            {
                if (!String.IsNullOrWhiteSpace(fileName))
                {
                    if (lastModified != File.GetLastWriteTime(fileName))
                    {
                        lastModified = File.GetLastWriteTime(fileName);                        
                    }
                }
                if (!bReadonly)
                    this.SetSizeAndLocation();

                OnDocumentClose();
            }

            else e.Cancel = true;
        }

        /// <summary>
        /// The write time is refreshed even when SaveDocument threw, because the error is only
        /// shown to the user.
        /// </summary>
        private void saveToolStripMenuItem_Click(object sender, EventArgs e)
        {
            try
            {
                axDHTMLWrapper1.SaveDocument();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);                
            }
             if (!String.IsNullOrWhiteSpace(fileName))
             {
                 lastModified = File.GetLastWriteTime(fileName); 
             }
        }

        /// <summary>
        /// Subscribed in the constructor; turns the control's BeforeSave into DocumentBeforeSave.
        /// </summary>
        private void BeforeSave(object sender, AxKWNetEditLib._IDHTMLWrapperEvents_BeforeSaveEvent e)
        {
            this.OnDocumentBeforeSave();
        }

        /// <summary>
        /// Runs the same closing steps as QuitForm and then calls Close. Close raises FormClosing,
        /// so QuitForm runs again with the control already null: that pass skips the prompt, writes
        /// the window bounds again for writable documents and raises DocumentClose from there as
        /// well. If DocChanged is 1, nothing happens and the window stays open.
        /// </summary>
        private void exitToolStripMenuItem_Click(object sender, EventArgs e)
        {
            int result = 0;
            if (axDHTMLWrapper1 != null)
            {
                if (!String.IsNullOrWhiteSpace(fileName))
                {
                    if (!bReadonly)
                    {
                        KWNetEditLib.DHTMLWRAPPER_SAVEMODE saveMdoe = DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_PROMPT;
                        axDHTMLWrapper1.CloseDocument(saveMdoe);
                        result = axDHTMLWrapper1.DocChanged;
                    }

                    else
                    {
                        KWNetEditLib.DHTMLWRAPPER_SAVEMODE noSaveMode = DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_NOSAVE;
                        axDHTMLWrapper1.CloseDocument(noSaveMode);

                        result = axDHTMLWrapper1.DocChanged;
                    }
                }
                if (result != 1)
                {
                    axDHTMLWrapper1.ShowUI(false);
                    axDHTMLWrapper1 = null;                    
                }
            }

            if (result != 1)
            {
                if (!String.IsNullOrWhiteSpace(fileName))
                {
                    if (lastModified != File.GetLastWriteTime(fileName))
                    {
                        lastModified = File.GetLastWriteTime(fileName);                        
                    }
                }
                if (!bReadonly)
                    this.SetSizeAndLocation();

                OnDocumentClose();
                this.Close();
            }
        }

        /// <summary>
        /// Handles both Resize and ResizeEnd and returns early once the control has been released.
        /// It uses the constructor's formula, so a 1000-pixel-wide form gives a 980-pixel-wide
        /// control.
        /// </summary>
        private void axDHTMLWrapper1_ChangePosition(object sender, EventArgs e)
        {
            if (this.axDHTMLWrapper1 == null)
            {
                return;
            }
            this.axDHTMLWrapper1.Top = this.menuStrip1.Height + 10;
            this.axDHTMLWrapper1.Left = 0;
            this.axDHTMLWrapper1.Height = this.Height - (3 * this.menuStrip1.Height);
            this.axDHTMLWrapper1.Width = this.Width - 20;
        }

        /// <summary>
        /// Returns the folder of the executing assembly including the trailing separator. For
        /// example, "C:\Tools\AllaTia.exe" gives "C:\Tools\". It returns "" when the path is empty
        /// or has no separator after the first character.
        /// </summary>
        private string GetApplicationPath()
        {
            string retVal = "";
            string strAssemblyLocation = Assembly.GetExecutingAssembly().Location;
            if (strAssemblyLocation.Length > 0)
            {
                int found = Assembly.GetExecutingAssembly().Location.LastIndexOf(Path.DirectorySeparatorChar);
                if (found > 0)
                {
                    retVal = strAssemblyLocation.Remove(found + 1);
                }
            }
            return retVal;
        }

        /// <summary>
        /// Fills shell_Items with the shell verbs registered for the loaded file's extension. The
        /// default value of HKCR\&lt;ext&gt; names the file type, and each subkey of
        /// HKCR\&lt;type&gt;\shell is one verb. OPEN is shown as Display, EDIT and PRINT under
        /// their own key name and any other verb under its key's default value, while verbs with
        /// blank text are left out. Both callers discard the return value, so failures show only as
        /// message boxes and an empty or partial list.
        /// </summary>
        private long GetShellItems()
        {
            int error = ERROR_SUCCESS;  // no error
            IntPtr hKey1, hKey2;
            // 255 bytes hold a UTF-16 value of at most 126 characters plus its terminator (254
            // bytes); 127 characters would need 256.
            byte[] data = new byte[255];
            string strTest = "";
            string strKeyName = "";
            string str = "";

            // Cleared first so that an early return leaves no verbs from a previously loaded file.
            shell_Items.Clear();
            
            try
            {
                // GetExtension keeps the dot, for example ".html", which is the subkey name under
                // HKCR. A file without an extension gives an empty string and returns here, while
                // error is still 0.
                strTest = System.IO.Path.GetExtension(fileName);
                if (strTest == String.Empty)
                {
                    MessageBox.Show("Shell call impossible: wrong file extension", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return error;
                }
            }
            catch (ArgumentException)
            {
                MessageBox.Show("Shell call impossible: path contains one or more invalid characters", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return error;
            }

            error = RegOpenKeyEx(HKEY_CLASSES_ROOT, strTest, 0, KEY_READ, out hKey1);
            if (error != ERROR_SUCCESS)
            {
                RegCloseKey(hKey1);
                MessageBox.Show("Shell call impossible: error accessing registry. Err = " + Convert.ToString(error), "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return error;
            }
            int size = 255;
            error = RegQueryValueEx(hKey1, null, System.IntPtr.Zero, 0, data, ref size);

            // Closed before the result is checked, so the handle is freed on both the success and
            // the error path.
            RegCloseKey(hKey1);
            if (error != ERROR_SUCCESS)
            {
                MessageBox.Show("Shell call impossible: error accessing registry. Err = " + Convert.ToString(error), "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return error;
            }

            if (size > 255)
            {
                MessageBox.Show("Shell call impossible: requested registry value is too long", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return error;
            }
            // Decoding the whole buffer and cutting at the first NUL drops both the terminator and
            // the zero padding after it.
            string strhKey = System.Text.Encoding.Unicode.GetString(data);
            int indexOfTerminator = strhKey.IndexOf("\0");  // http://en.wikipedia.org/wiki/Null-terminated_string
            if (indexOfTerminator > 255)
            {
                MessageBox.Show("Shell call impossible: requested registry value is too long", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return error;
            }

            strhKey = strhKey.Remove(indexOfTerminator);

            // reading the shell entries from the registry  
            // HKCR + "strTest" + \\\"strhKey" + \\shell
            strhKey += @"\shell";
            // hKey1 is reused for the shell key, and strhKey keeps the "<type>\shell" path so that
            // verb subkeys can be opened below by appending their names.
            error = RegOpenKeyEx(HKEY_CLASSES_ROOT, strhKey, 0, KEY_READ, out hKey1);
            if (error != ERROR_SUCCESS)
            {
                RegCloseKey(hKey1);
                MessageBox.Show("Shell call impossible: error accessing registry. Err = " + Convert.ToString(error), "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return error;
            }

            int keys;
            // Only keys is filled, and it bounds the enumeration loop.
            error = RegQueryInfoKey(hKey1, null, 0, 0, out keys, 0, 0, 0, 0, 0, 0, System.IntPtr.Zero);
            if (error != ERROR_SUCCESS)
            {
                RegCloseKey(hKey1);
                MessageBox.Show("Shell call impossible: error accessing registry. Err = " + Convert.ToString(error), "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return error;
            }

            // zaehler is the subkey index; every skip path increments it before continuing, so one
            // unreadable verb does not end the loop.
            int zaehler = 0;
            while (zaehler < keys)
            {
                // The buffer is zeroed and sized to 256 bytes, room for a 127-character name plus
                // terminator. size is set to 128 characters, but RegEnumKeyEx checks room against
                // data.Length.
                Array.Clear(data, 0, data.Length);
                Array.Resize<byte>(ref data, 256);
                size = data.Length / 2;
                error = RegEnumKeyEx(hKey1, zaehler, data, ref size, 0, null, 0, System.IntPtr.Zero);

                if (error != ERROR_SUCCESS)
                {
                    zaehler++;
                    continue;
                }
                if (size > 256)
                {
                    zaehler++;
                    continue;
                }

                str = System.Text.Encoding.Unicode.GetString(data);
                indexOfTerminator = str.IndexOf("\0");  // http://en.wikipedia.org/wiki/Null-terminated_string
                if (indexOfTerminator > 256)
                {
                    zaehler++;
                    continue;
                }
                str = str.Remove(indexOfTerminator);

                // The match on the verb key name ignores case, and str keeps its original casing
                // both as the command and, for EDIT and PRINT, as the menu text.
                if (String.Compare(str, "OPEN", true) == 0 ||
                   String.Compare(str, "EDIT", true) == 0 ||
                   String.Compare(str, "PRINT", true) == 0)
                {
                    // standard entries use a fixed menu text
                    if (String.Compare(str, "OPEN", true) == 0)
                    {
                        strKeyName = "Display";
                    }
                    else
                    {
                        strKeyName = str;
                    }
                }
                else
                {
                    // get the menu text for the other entries
                    string strhKeyCommand = strhKey + @"\" + str;

                    // Opens <type>\shell\<verb>, whose default value supplies the menu text for
                    // verbs other than OPEN, EDIT and PRINT.
                    error = RegOpenKeyEx(HKEY_CLASSES_ROOT, strhKeyCommand, 0, KEY_READ, out hKey2);
                    if (error != ERROR_SUCCESS)
                    {
                        zaehler++;
                        continue;
                    }

                    size = 255;
                    Array.Clear(data, 0, data.Length);
                    // Back to 255 bytes, so menu texts have the same 126-character limit as the
                    // first query.
                    Array.Resize<byte>(ref data, 255);

                    error = RegQueryValueEx(hKey2, null, System.IntPtr.Zero, 0, data, ref size);

                    RegCloseKey(hKey2);

                    if (error != ERROR_SUCCESS)
                    {
                        zaehler++;
                        continue;
                    }

                    if (size > 255)
                    {
                        zaehler++;
                        continue;
                    }

                    strKeyName = System.Text.Encoding.Unicode.GetString(data);
                    indexOfTerminator = strKeyName.IndexOf("\0");  // http://en.wikipedia.org/wiki/Null-terminated_string
                    if (indexOfTerminator > 255)
                    {
                        zaehler++;
                        continue;
                    }

                    strKeyName = strKeyName.Remove(indexOfTerminator);
                }
                // strKeyName survives from earlier iterations, but every path that reaches this
                // point has just set it, so this check drops only verbs whose own text is empty,
                // such as a verb key with an empty default value.
                if (!String.IsNullOrWhiteSpace(strKeyName))
                {
                    ShellEntry entry = new ShellEntry();
                    // The verb key name is the command passed to ShellExecute; the text is what
                    // the menu shows and what shellMenuItem_Click matches on.
                    entry.SetMenuCommand(str);
                    entry.SetMenuEntry(strKeyName);
                    shell_Items.Add(entry);
                }

                zaehler++;
            }
            return 0;
        }


        /// <summary>
        /// Replaces the Shell drop-down with one item per shell_Items entry, each wired to
        /// shellMenuItem_Click; an empty list leaves the drop-down empty.
        /// </summary>
        private void AddMenuItemsForShell()
        {
            this.shellToolStripMenuItem.DropDownItems.Clear();

            this.shellMenuItems = new System.Windows.Forms.ToolStripItem[shell_Items.Count];

            for (int i = 0; i < shell_Items.Count; i++)
            {
                this.shellMenuItems[i] = new System.Windows.Forms.ToolStripMenuItem();
                this.shellMenuItems[i].Name = @"shellMenuItems" + Convert.ToString(i);
                this.shellMenuItems[i].Size = new System.Drawing.Size(40, 22);
                this.shellMenuItems[i].Text = shell_Items[i].GetMenuEntry();
                this.shellMenuItems[i].Click += new System.EventHandler(this.shellMenuItem_Click);
                this.shellToolStripMenuItem.DropDownItems.Add(this.shellMenuItems[i]);
            }
        }


        #region utility functions

        /// <summary>
        /// Applies the first line that does not start with an apostrophe and ignores the lines
        /// after it, so an empty or comment-only file changes nothing. Show is called only when the
        /// file exists.
        /// </summary>
        private void GetSizeAndLocation()
        {
            if (File.Exists(settingsFile))
            {
                foreach (var readLine in File.ReadLines(settingsFile))
                {
                    if (readLine.StartsWith(@"'"))
                        continue;
                    ParseLine(readLine);
                    break;
                }
                 Show();
            }
            else
            {
                MessageBox.Show("Settings file doesn't exist", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }


        /// <summary>
        /// Writes Top;Left;Height;Width as the whole file, in the order ParseLine reads them. A
        /// minimized window is restored first so that the saved values are the normal window's
        /// bounds.
        /// </summary>
        private void SetSizeAndLocation()
        {
            string str = "100;100;850;1000";
            if (this.WindowState == FormWindowState.Minimized) this.WindowState = FormWindowState.Normal;
            str = System.Convert.ToString(this.Top) + ";" + System.Convert.ToString(this.Left) + ";" + System.Convert.ToString(this.Height) + ";" + System.Convert.ToString(this.Width);
            string myDocStr = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            settingsFile = myDocStr + @"\AllaTia.ini";
            try
            {
                System.IO.File.WriteAllText(settingsFile, str);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Can not save application settings, " + ex.Message, "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }


        /// <summary>
        /// Takes one ';'-separated field at a time, so "100;200;850;1000" sets Top 100, Left 200,
        /// Height 850 and Width 1000. A missing separator or empty field shows a message and stops,
        /// and the fields already set stay applied. A non-numeric field makes Int32.Parse throw,
        /// and that exception is not caught here.
        /// </summary>
        private void ParseLine(string strString)
        {
            int start = 0;
            int end = 0;
            int right = 0;

            end = strString.IndexOf(";");
            // end <= 0 covers both a missing ';' (-1) and a ';' in first position, which means an
            // empty field.
            if (end <= 0)
            {
                MessageBox.Show("Wrong application settings in the AllaTia.ini file", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
            right = Int32.Parse(strString.Substring(start, end));
            this.Top = right;
            strString = strString.Substring(end + 1);

            end = strString.IndexOf(";");
            if (end <= 0)
            {
                MessageBox.Show("Wrong application settings in the AllaTia.ini file", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
            right = Int32.Parse(strString.Substring(start, end));
            this.Left = right;
            strString = strString.Substring(end + 1);

            end = strString.IndexOf(";");
            if (end <= 0)
            {
                MessageBox.Show("Wrong application settings in the AllaTia.ini file", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
            right = Int32.Parse(strString.Substring(start, end));
            this.Height = right;
            strString = strString.Substring(end + 1);

            right = Int32.Parse(strString);
            this.Width = right;
        }

        #endregion utility functions

        /// <summary>
        /// Unlike OpenDocument, this always opens writable with language DE. It records the new
        /// file and rebuilds the Shell menu before the control loads the file, so a failed load
        /// still leaves fileName set to the chosen path.
        /// </summary>
        private void openToolStripMenuItem_Click(object sender, EventArgs e)
        {
            this.openFileDialog1.Filter = "(*.html)|*.html|(*.htm)|*.htm";

            if (this.openFileDialog1.ShowDialog() == DialogResult.OK) // Test result.
            {
                // open the document
                if (File.Exists(this.openFileDialog1.FileName))
                {
                    if (!String.IsNullOrWhiteSpace(fileName))
                    {
                        try
                        {
                            // first close existing document
                            axDHTMLWrapper1.CloseDocument(DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_PROMPT);
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show(ex.Message, "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                    }
                    
                    fileName = this.openFileDialog1.FileName;
                    bReadonly = false;
                    language = "DE";
                    lastModified = File.GetLastWriteTime(fileName);
                    shellToolStripMenuItem.Enabled = true;
                    this.GetShellItems();
                    this.AddMenuItemsForShell();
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
                    MessageBox.Show("file '" + this.openFileDialog1.FileName + "' doesn't exist", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
        }

        /// <summary>
        /// Maps the clicked item back to its verb by menu text; when two entries share a text, the
        /// first one in shell_Items wins.
        /// </summary>
        private void shellMenuItem_Click(object sender, EventArgs e)
        {
            ToolStripMenuItem item = (ToolStripMenuItem)sender;
            string strCommand = "";
            string strMenuEntry = item.Text;

            foreach (ShellEntry akwEntry in shell_Items)
            {
                if (String.Compare(strMenuEntry, akwEntry.GetMenuEntry()) == 0)  // strings are equal if strCompare returns 0
                {
                    strCommand = akwEntry.GetMenuCommand();
                    break;
                }
            }
            if (!strCommand.Equals(""))
            {
                this.StartShellProcess(strCommand);
                // if ShellExecute fails you will see an error message
            }
            else
            {
                MessageBox.Show("call '" + strMenuEntry + "' failed: empty command", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Closes the document with prompting and returns if DocChanged is then 1. Otherwise the
        /// verb is run on the file and the form is disabled while a modal message waits. OK
        /// re-enables the form and reloads the file, picking up what the external program wrote.
        /// Cancel closes the document, releases the control and closes the form, and the resulting
        /// QuitForm pass skips the control.
        /// </summary>
        private void StartShellProcess(string command)
        {
               if (String.IsNullOrWhiteSpace(fileName))
                {
                    MessageBox.Show("Shell call impossible: there is no document for editing","KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
                if (!File.Exists(fileName))
                    {
                        MessageBox.Show("Shell call impossible: file doesn't exists", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }

                 int retVal;
                 int result = 0;
                 try
                    {
                        axDHTMLWrapper1.CloseDocument(DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_PROMPT);
                    }
                    catch (Exception ex)
                    {
                        MessageBox.Show(ex.Message, "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }   
                    result = axDHTMLWrapper1.DocChanged;
                    if (result == 1)
                        return; 
                    lastModified = File.GetLastWriteTime(fileName);

                    // Process.Start returns without waiting for the program, so the message box
                    // below is what holds the session until the user answers.
                    retVal = (int) ShellExecute(IntPtr.Zero, command, fileName, "", "", ShowCommands.SW_SHOWNORMAL);
                    if (retVal < 33)
                    {
                        MessageBox.Show("Shell call impossible, Err = " + Convert.ToString(retVal), "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }
                    // changing form
                    this.DisableForm();

                    lastModified = File.GetLastWriteTime(fileName);   // update after loading document

                    if (MessageBox.Show("You have launched an external application. If you want to resume your KW HTML Editor session and reload the document please click the button OK", "KW HTML Editor", MessageBoxButtons.OKCancel, MessageBoxIcon.Warning) == DialogResult.OK)
                    {
                       // changing form back
                        this.EnableForm();
                        return;
                    }

                    KWNetEditLib.DHTMLWRAPPER_SAVEMODE saveMdoe = DHTMLWRAPPER_SAVEMODE.DHTMLWRAPPER_SAVEMODE_PROMPT;
                    axDHTMLWrapper1.CloseDocument(saveMdoe);
                    axDHTMLWrapper1.ShowUI(false);
                    axDHTMLWrapper1 = null;
                    lastModified = File.GetLastWriteTime(fileName);
                    this.Close();
                    return;
        }

        /// <summary>
        /// Disables each top-level control, which here are the menu strip and the editor, and hides
        /// the editor so that neither can be used while the external program runs.
        /// </summary>
        private void DisableForm()
        {
            foreach (Control ctrl in this.Controls)
            {
                  ctrl.Enabled = false;
            }
                  this.axDHTMLWrapper1.Visible = false;
        }

        /// <summary>
        /// Reverses DisableForm and reopens fileName writable (0) with the stored language; the
        /// Shell menu that leads here is enabled only on paths that also set bReadonly to false. A
        /// blank language stops before the reopen and leaves the editor hidden.
        /// </summary>
        private void EnableForm()
        {
            foreach (Control ctrl in this.Controls)
            {
                  ctrl.Enabled = true;
            }
            if (!String.IsNullOrWhiteSpace(fileName))
            {
                 if (String.IsNullOrWhiteSpace(language))
                    {
                        MessageBox.Show("Empty Language. Reload not possible.", "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        return;
                    }

                  try
                  {
                    axDHTMLWrapper1.OpenDocument(fileName, 0, language);
                  }
                  catch (Exception ex)
                  {
                      MessageBox.Show(ex.Message, "KW HTML Editor", MessageBoxButtons.OK, MessageBoxIcon.Error);
                  }
            }
            this.axDHTMLWrapper1.Visible = true;
            this.Activate();                          // bring to foreground
        }

        /// <summary>
        /// Subscribed in the constructor; forwards the control's AfterSave as DocumentAfterSave.
        /// </summary>
        private void axDHTMLWrapper1_AfterSave(object sender, AxKWNetEditLib._IDHTMLWrapperEvents_AfterSaveEvent e)
        {            
            OnDocumentAfterSave();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer-generated setup. Besides building the menus, it wires FormClosing to QuitForm
        /// and both Resize and ResizeEnd to axDHTMLWrapper1_ChangePosition; the constructor then
        /// replaces the editor's designer position and size with its own layout.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
            this.menuStrip1 = new System.Windows.Forms.MenuStrip();
            this.fileToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.openToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.saveToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.exitToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.shellToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.openFileDialog1 = new System.Windows.Forms.OpenFileDialog();
            this.axDHTMLWrapper1 = new AxKWNetEditLib.AxDHTMLWrapper();
            this.menuStrip1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.axDHTMLWrapper1)).BeginInit();
            this.SuspendLayout();
            // 
            // menuStrip1
            // 
            this.menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.fileToolStripMenuItem,
            this.shellToolStripMenuItem});
            this.menuStrip1.Location = new System.Drawing.Point(0, 0);
            this.menuStrip1.Name = "menuStrip1";
            this.menuStrip1.Size = new System.Drawing.Size(1093, 28);
            this.menuStrip1.TabIndex = 0;
            this.menuStrip1.Text = "menuStrip1";
            // 
            // fileToolStripMenuItem
            // 
            this.fileToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.openToolStripMenuItem,
            this.saveToolStripMenuItem,
            this.exitToolStripMenuItem});
            this.fileToolStripMenuItem.Name = "fileToolStripMenuItem";
            this.fileToolStripMenuItem.Size = new System.Drawing.Size(44, 24);
            this.fileToolStripMenuItem.Text = "File";
            // 
            // openToolStripMenuItem
            // 
            this.openToolStripMenuItem.Name = "openToolStripMenuItem";
            this.openToolStripMenuItem.Size = new System.Drawing.Size(152, 24);
            this.openToolStripMenuItem.Text = "Open";
            this.openToolStripMenuItem.Visible = false;
            this.openToolStripMenuItem.Click += new System.EventHandler(this.openToolStripMenuItem_Click);
            // 
            // saveToolStripMenuItem
            // 
            this.saveToolStripMenuItem.Name = "saveToolStripMenuItem";
            this.saveToolStripMenuItem.Size = new System.Drawing.Size(152, 24);
            this.saveToolStripMenuItem.Text = "Save";
            this.saveToolStripMenuItem.Click += new System.EventHandler(this.saveToolStripMenuItem_Click);
            // 
            // exitToolStripMenuItem
            // 
            this.exitToolStripMenuItem.Name = "exitToolStripMenuItem";
            this.exitToolStripMenuItem.Size = new System.Drawing.Size(152, 24);
            this.exitToolStripMenuItem.Text = "Exit";
            this.exitToolStripMenuItem.Click += new System.EventHandler(this.exitToolStripMenuItem_Click);
            // 
            // shellToolStripMenuItem
            // 
            this.shellToolStripMenuItem.Name = "shellToolStripMenuItem";
            this.shellToolStripMenuItem.Size = new System.Drawing.Size(53, 24);
            this.shellToolStripMenuItem.Text = "Shell";
            // 
            // openFileDialog1
            // 
            this.openFileDialog1.FileName = "openFileDialog1";
            // 
            // axDHTMLWrapper1
            // 
            this.axDHTMLWrapper1.Enabled = true;
            this.axDHTMLWrapper1.Location = new System.Drawing.Point(336, 188);
            this.axDHTMLWrapper1.Name = "axDHTMLWrapper1";
            this.axDHTMLWrapper1.OcxState = ((System.Windows.Forms.AxHost.State)(resources.GetObject("axDHTMLWrapper1.OcxState")));
            this.axDHTMLWrapper1.Size = new System.Drawing.Size(434, 243);
            this.axDHTMLWrapper1.TabIndex = 1;
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1093, 545);
            this.Controls.Add(this.axDHTMLWrapper1);
            this.Controls.Add(this.menuStrip1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MainMenuStrip = this.menuStrip1;
            this.Name = "Form1";
            this.Text = "Form1";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.QuitForm);
            this.ResizeEnd += new System.EventHandler(this.axDHTMLWrapper1_ChangePosition);
            this.Resize += new System.EventHandler(this.axDHTMLWrapper1_ChangePosition);
            this.menuStrip1.ResumeLayout(false);
            this.menuStrip1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.axDHTMLWrapper1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
