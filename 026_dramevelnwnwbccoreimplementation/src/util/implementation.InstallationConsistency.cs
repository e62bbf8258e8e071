/*
 * Detects installation problems in two passes and reports them. CheckInstallationFolder scans the
 * files in the main assembly's folder and writes a table of results to the log. For .exe and .dll
 * files it checks that the file version starts with the main assembly's major.minor.build prefix,
 * and on release codelines it also checks the signing certificate's subject, issuer and validity
 * dates. CheckInstallationConsistency runs that scan outside debug builds, then inspects the
 * managed assemblies and native modules actually loaded in the process. It collects each problem
 * in one StringBuilder through ReportInstallationInconsistency, logs the result and shows it in a
 * dialog through the UI thread helper. Both passes consult IsFileInExclusionList before reporting
 * or checking a file.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Windows;
using dramevel.nw.nwbc.core.implementation.ui.dialogs;
using dramevel.nw.nwbc.core.implementation.ui.windows;
using dramevel.nw.nwbc.translation.api;
using dramevel.nw.nwbc.uiutil.api;
using dramevel.nw.nwbc.uiutil.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.config;
using dramevel.nw.nwbc.util.info;
using dramevel.nw.nwbc.util.trace;
using dramevel.nw.nwbc.util.trace.ambit;
using FileVersionInfo = System.Diagnostics.FileVersionInfo;

namespace dramevel.nw.nwbc.core.implementation.util
{
    /// <summary>
    /// Helper class for checks of common installation problems.
    /// For internal NWBC use only.
    /// </summary>
    public class InstallationConsistency
    {
        /// <summary>
        /// Checks installation consistency (file versions and locations of NWBC binaries). A summary message
        /// diagnostics message is shown to the user if inconsistencies are detected or the force flag is set.
        /// </summary>
        /// <param name="reportSuccess">Report success and log installation inconsistenctes irrespective of the
        /// configuration parameter NWBC_UTIL_SHOW_INSTALLATION_WARNINGS</param>
        public static void CheckInstallationConsistency(bool reportSuccess)
        {
            // The folder scan only writes to the log and its result is discarded here, so it runs
            // ahead of the configuration check below and happens even when the user has turned
            // installation warnings off.
            if (!BasicSystemInformation.IsDebugBuild)
            {
                CheckInstallationFolder();
            }

            // With reportSuccess set, the configuration switch is not read at all, so an
            // explicitly requested check still reaches the dialog code at the end.
            if (!reportSuccess)
            {
                var showWarnings = ConfigManager.Instance.ReadValue<bool>(ConfigEntry.CONFIG_SHOW_INSTALLATION_WARNINGS);
                if (!showWarnings)
                {
                    // Do not bother user with installation hints
                    return;
                }
            }

            // Collects every inconsistency text; its length is also what decides below whether the
            // error dialog is shown, and the first append inserts the header text.
            var errors = new StringBuilder();
            try
            {
                // Check main NWBC binary
                var mainAssembly = SystemUtil.GetMainAssembly();
                // Lowercased so the per-module directory comparison below ignores case, since
                // module directories are lowercased the same way.
                var mainDirectory = Path.GetDirectoryName(mainAssembly.Location).ToLower();
                var inconsistentLocation = false;

                string mainBinaryFilenameWithoutExtension = Path.GetFileNameWithoutExtension(mainAssembly.Location);
                // Compares case-insensitively against a fixed name; a mismatch is reported, but
                // the remaining checks still run.
                if (mainBinaryFilenameWithoutExtension.ToUpper() != "NWBC")
                {
                    // Main file is not NWBC
                    ReportInstallationInconsistency(errors, string.Format(Translation.Get(NwbcTextID.SH_INSTCHECK_NOT_NWBCEXE), "NWBC.exe"));
                }

                // Check loaded modules
                string expectedVersion = null;

                // The managed pass finds the core assembly's version and records the file name of
                // every managed module, so the native pass can tell managed modules from the rest.
                var assemblies = AppDomain.CurrentDomain.GetAssemblies();
                // ReSharper disable LoopCanBeConvertedToQuery
                var loadedManabeCoreModules = new Dictionary<string, bool>();
                foreach (var assembly in assemblies)
                {
                    var assemblyName = assembly.GetName();
                    if (assemblyName.Name.ToLower() == "nwbccore")
                    {
                        var version = assemblyName.Version;
                        expectedVersion = version.Major + "." + version.Minor + "." + version.Build;
                    }

                    var modules = assembly.GetModules();
                    foreach (var module in modules)
                    {
                        // The dictionary serves as a set; assigning by index instead of calling
                        // Add keeps a repeated module name from throwing.
                        loadedManabeCoreModules[module.Name] = true;
                    }
                }
                // ReSharper restore LoopCanBeConvertedToQuery

                // Check other modules with the same company name as NWBC
                var processModules = Process.GetCurrentProcess().Modules;
                // Reference version for matching modules that are not in the managed set; it is
                // taken from the first such module, and every later one is compared with it.
                string expectedOtherVersion = null;

                // Without the core assembly, expectedVersion stays null and is instead taken from
                // the first managed module met in the loop below.
                if (expectedVersion == null)
                {
                    ReportInstallationInconsistency(errors, string.Format(Translation.Get(NwbcTextID.SH_INSTCHECK_NO_NWBCCORE), "NwbcCore.exe"));
                }


                foreach (ProcessModule processModule in processModules)
                {
                    // Only modules whose company name starts with "SAP" are checked. A module
                    // without a company name is skipped.
                    if (processModule.FileVersionInfo.CompanyName != null && processModule.FileVersionInfo.CompanyName.ToUpper().StartsWith("SAP"))
                    {
                        // A module outside the main folder is reported by its full path; the
                        // expected-location line is written before the first of these reports
                        // only.
                        if (Path.GetDirectoryName(processModule.FileName).ToLower() != mainDirectory)
                        {
                            if (!inconsistentLocation)
                            {
                                // Only notify about inconsistent location once
                                inconsistentLocation = true;
                                if (!IsFileInExclusionList(processModule.FileName))
                                {
                                    ReportInstallationInconsistency(errors, string.Format(Translation.Get(NwbcTextID.SH_INSTCHECK_EXPECTED_LOCATION),mainDirectory));
                                }
                            }

                            if (!IsFileInExclusionList(processModule.FileName))
                            {
                                ReportInstallationInconsistency(errors, string.Format(Translation.Get(NwbcTextID.SH_INSTCHECK_UNEXPECTED_LOCATION), processModule.FileName));
                            }
                        }


                        var filename = Path.GetFileName(processModule.FileName);
                        var version = processModule.FileVersionInfo.FileMajorPart + "." +
                        processModule.FileVersionInfo.FileMinorPart + "." +
                        processModule.FileVersionInfo.FileBuildPart;

                        if (loadedManabeCoreModules.ContainsKey(filename))
                        {
                            // Removing the entry means a second module with the same file name
                            // falls into the other branch and is compared against
                            // expectedOtherVersion instead.
                            loadedManabeCoreModules.Remove(filename);

                            if (expectedVersion == null)
                            {
                                expectedVersion = version;
                            }
                            else
                            {
                                // A managed module's file version is compared with the core
                                // assembly's assembly version, so both must agree in their first
                                // three parts.
                                if (expectedVersion != version && !IsFileInExclusionList(processModule.FileName))
                                {
                                    ReportInstallationInconsistency(errors, string.Format(Translation.Get(NwbcTextID.SH_INSTCHECK_UNEXPECTED_VERSION_M), filename, version, expectedVersion));
                                }
                            }
                        }
                        else
                        {
                            if (expectedOtherVersion == null)
                            {
                                expectedOtherVersion = version;
                            }
                            else
                            {
                                if (expectedOtherVersion != version && !IsFileInExclusionList(processModule.FileName))
                                {
                                    ReportInstallationInconsistency(errors, string.Format(Translation.Get(NwbcTextID.SH_INSTCHECK_UNEXPECTED_VERSION_N), filename, version, expectedOtherVersion));
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                // A failure ends the checks early but keeps whatever was collected before it,
                // which is still logged and shown below.
                Log.LogException(exc, "Failed to perform installation consistency");
            }

            var ok = Translation.Get(NwbcTextID.SH_OK_BUTTON);
            // Any collected error produces the error dialog; the success dialog appears only when
            // reportSuccess is set and nothing was found.
            if (errors.Length > 0)
            {
                Log.Error(errors);
                // The dialog is built and shown inside a delegate handed to
                // UI.Thread.RunOrBeginRun rather than directly on the calling thread.
                UI.Thread.RunOrBeginRun(delegate
                {
                    var message = new MessageDialog.Form(
                        Translation.Get(NwbcTextID.SH_INSTCHECK_CAPTION),
                        errors.ToString(),
                        MessageDialogCanvas.Icon.Error,
                        ok,
                        ok
                        );
                    // Once the dialog has loaded, raises its message area's maximum width to 1000
                    // so the multi-line error list gets more horizontal room; nothing changes if
                    // no MessageDialogCanvas ancestor is found.
                    message.OnLoadedHandler = details =>
                    {
                        var canvas = details.LogicalAncestor<MessageDialogCanvas>();
                        if (canvas != null)
                        {
                            canvas._message.MaxWidth = 1000;
                        }
                    };
                    MessageDialog.Show(message);
                });
            }
            else if (reportSuccess)
            {
                UI.Thread.RunOrBeginRun(delegate
                {
                    MessageDialog.Show(new MessageDialog.Form(
                        Translation.Get(NwbcTextID.SH_INSTCHECK_CAPTION),
                        Translation.Get(NwbcTextID.SH_INSTCHECK_NO_INCONSISTENCIES),
                        MessageDialogCanvas.Icon.Success,
                        ok,
                        ok
                        ));
                });
            }
        }

        private static void ReportInstallationInconsistency(StringBuilder errors, string error)
        {
            // The header is added only while the builder is still empty, so it appears once at the
            // top followed by a blank line; each error then ends with "\n".
            if (errors.Length == 0)
            {
                // Output prefix message on first error
                errors.AppendLine(Translation.Get(NwbcTextID.SH_INSTCHECK_WARN_CONTACT_ADMIN));
                errors.AppendLine();
            }
            errors.Append(error);
            errors.Append("\n");
        }

       /// <summary>
        /// Check that the NWBC installation folder looks OK
        /// </summary>
        public static bool CheckInstallationFolder()
        {
            // The Footprint spans the whole scan and receives the overall result just before it is
            // disposed.
            using (var footprint = new Footprint())
            {
                // Starts true and is combined with &= per checked file, so one failing file makes
                // the result false while the loop still visits and logs every other file.
                bool success = true;


                StringBuilder builder = new StringBuilder();
                builder.AppendLine();
                builder.AppendLine();
                builder.AppendLine("==== Installation Consistency ====");
                
                string folder = GetInstallationFolder();
                builder.AppendLine("Installation Folder: " + folder);

                // Every binary's canonicalized file version must start with this prefix, e.g.
                // "7.70.12." taken from the main assembly.
                string mainVersionPrefix = GetMainVersionPrefix();
                builder.AppendLine("Expected FileVersion: " + mainVersionPrefix + "* (from: " + Path.GetFileName(MainAssemblyLocation) + ")");


                // Only the top level of the folder is scanned; subfolders are not visited.
                var files = Directory.GetFiles(folder);

                foreach (var file in files)
                {
                    // Excluded files are logged at debug level and add no row to the table.
                    if (IsFileInExclusionList(file))
                    {
                        Log<Infrastructure>.Debug("Found file contained in exclusion list: " + file);
                    }
                    else
                    {
                        success &= CheckInstallationFile(builder, mainVersionPrefix, file);
                    }
                }

                builder.AppendLine();
                builder.AppendLine();

                if (success)
                {
                    Log<Infrastructure>.Debug("Installation OK" + builder);
                }
                else
                {
                    // The same failure is logged as a warning in debug builds and as an error
                    // otherwise.
                    if (BasicSystemInformation.IsDebugBuild) 
                    {
                        Log<Infrastructure>.Warn("Installation broken!" + builder);
                    }
                    else 
                    {
                       Log<Infrastructure>.Error("Installation broken!" + builder);
                    }
                   
                }
                
                footprint.SetResult(success);
                return success;
            }
        }

        /// <summary>
        /// True, if the file is in the exclusion list and should NOT be checked.
        /// </summary>
        internal static bool IsFileInExclusionList(string filenameToCheck)
        {
            // The files which are NOT checked
            string[] EXCLUSION_LIST = { "moq.dll", "nwbcconfiguration_accessor.dll", "testnwbcunit.dll", 
                                         "sbussto.dll", "nwbc.exe", "landscape_migration.dll", "sap*.dll",
                                  "convlib.dll", "browserutil.dll" };

            // Entries are tested in order and the first match returns true. An entry with an
            // asterisk after its first character is a wildcard: the part before it must start, and
            // the part after it must end, the name following the last backslash. Other entries
            // only need to end the lowercased path, so a name with extra leading characters, such
            // as myconvlib.dll, matches too.
            foreach (string exclusion in EXCLUSION_LIST)
            {
                if (exclusion.Contains("*"))
                {
                    int idx = exclusion.IndexOf("*", StringComparison.Ordinal);
                    // An asterisk at index 0 gives no prefix, and such an entry never matches.
                    if (idx > 0)
                    {
                        string startWith = exclusion.Substring(0, idx);
                        string endsWith = exclusion.Substring(idx + 1);

                        int lastSlash = filenameToCheck.LastIndexOf("\\", StringComparison.Ordinal);
                        // Needs a backslash after the first character and at least one character
                        // after it, so a bare file name without a path never matches a wildcard
                        // entry.
                        if (lastSlash > 0 && lastSlash + 1 < filenameToCheck.Length)
                        {
                            var fileName = filenameToCheck.Substring(lastSlash + 1);
                            // List entries are lowercase, so lowercasing the file name makes both
                            // comparisons case-insensitive.
                            if (fileName.ToLower().StartsWith(startWith) && fileName.ToLower().EndsWith(endsWith))
                            {
                                return true;
                            }
                        }
                    }

                }
                else if (filenameToCheck.ToLower().EndsWith(exclusion))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Writes one table row for the file and returns its verdict; only .exe and .dll files can
        /// fail, while any other file passes with or without a version.
        /// </summary>
        private static bool CheckInstallationFile(StringBuilder builder, string mainVersionPrefix, string filename)
        {

            FileVersionInfo info = FileVersionInfo.GetVersionInfo(filename);
            string filenameLower = filename.ToLower();

            bool success;
            string details;

            string version = info.FileVersion;
            if (version != null)
            {
                version = version.Replace(',', '.');
            }

            if (filenameLower.EndsWith(".exe") || filenameLower.EndsWith(".dll"))
            {
                // It is a binary
                if (version == null)
                {
                    details = " missing file version";
                    success = false;
                } 
                else
                {
                    version = CanonicalizeFileVersion(version);
                    if (!version.StartsWith(mainVersionPrefix))
                    {
                        details = " wrong file version: " + version;
                        success = false;
                    }
                    else
                    {
                        details = " file version: " + version;
                        success = true;
                    }
                }

                // Signatures are examined only on release codelines; otherwise the codeline name
                // is added to the row.
                if (BasicSystemInformation.IsReleaseCodeline)
                {
                    try
                    {
                        // Throws for a file without an embedded signature, which the catch below
                        // records as a failure with the exception message.
                        X509Certificate certificate = X509Certificate.CreateFromSignedFile(filename);
                        string subject = certificate.Subject;
                        string issuer = certificate.Issuer;
                        // Subject and issuer are compared as exact strings; when the subject
                        // differs, the issuer is not examined.
                        if (subject != "CN=SAP SE, OU=SAP Production CSA2015, O=SAP SE, L=Exampletown, S=Example State, C=DE")
                        {
                            details = details + " !!! invalid subject of certificate !!!" + subject;
                            success = false;
                        }
                        else if (issuer != "CN=Symantec Class 3 SHA256 Code Signing CA, OU=Symantec Trust Network, O=Symantec Corporation, C=US")
                        {
                            details = details + " !!! invalid issuer of certificate !!!" + issuer;
                            success = false;
                        }
                        else
                        {
                            details = details + " - valid certificate";
                        }

                        // The validity dates are checked against local time whatever the subject
                        // and issuer result, so several failure messages can be appended to one
                        // row.
                        X509Certificate2 certificate2 = new X509Certificate2(certificate);

                        if (DateTime.Now < certificate2.NotBefore)
                        {
                            details = details + " !!! certificate not YET valid !!!" + certificate2.NotBefore;
                            success = false;
                        }
                        if (DateTime.Now > certificate2.NotAfter)
                        {
                            details = details + " !!! certificate expired !!!" + certificate2.NotAfter;
                            success = false;
                        }

                    }
                    catch (Exception e)
                    {
                        details = details + " !!! no or invalid certificate !!! " + e.Message;
                        success = false;
                    }
                }
                else
                {
                    details = details + " - certificate not checked (" + BasicSystemInformation.Codeline + ")";
                }
                
            }
            else
            {
                if (version == null)
                {
                    details = " no file version (ok)";
                    success = true;
                }
                else
                {
                    details = " file version: " + version;
                    success = true;
                }
                
            }

            // Name and details are padded to 30 and 40 characters so rows line up in the log;
            // longer values just push the next column to the right.
            string filenameOnly = Path.GetFileName(filename).PadRight(30);
            var productVersionPart = ", product version: " + info.ProductVersion;
            details = details.PadRight(40);

            builder.Append("\t");
            // Failed rows carry an E marker after the bracket, which sets them apart in the logged
            // table.
            if (success)
            {
                builder.AppendLine("]   " + filenameOnly + details + productVersionPart);
            }
            else
            {
                builder.AppendLine("] E " + filenameOnly + details + productVersionPart);
            }

            return success;

        }

        private static string CanonicalizeFileVersion(string version)
        {
            if (!version.IsSet())
            {
                return version;
            }
            string[] parts = version.Split('.');

            StringBuilder builder = new StringBuilder();
            foreach (var part in parts)
            {
                var partfix = part;
                // The Length > 1 condition keeps a part made only of zeros as "0" instead of
                // emptying it.
                while (partfix.StartsWith("0") && partfix.Length > 1)
                {
                    partfix = partfix.Substring(1);
                }
                builder.Append(partfix);
                builder.Append(".");
            }
            if (builder.Length > 0)
            {
                // Drops the dot appended after the last part.
                builder.Length -= ".".Length;
            }
            return builder.ToString();
        }

        private static string GetInstallationFolder()
        {
            string file = MainAssemblyLocation;
            file = Path.GetDirectoryName(file);
            return file;
        }

        private static string GetMainVersionPrefix()
        {
            string file = MainAssemblyLocation;

            var info = FileVersionInfo.GetVersionInfo(file);
            var version = info.FileVersion;
            // Splits on commas when any are present, otherwise on dots, e.g. "7,70,12,4" yields
            // "7.70.12."; the parts are used as they are, without CanonicalizeFileVersion.
            var versionParts = version.Split(version.Contains(",") ? ',' : '.');

            if (versionParts.Length < 4)
            {
                // With fewer than four parts a message is returned in place of the prefix; it then
                // appears in the log header and is what binary versions get compared against.
                return "Wrong main version: " + version;
            }
            else
            {
                return versionParts[0] + "." + versionParts[1] + "." + versionParts[2] + ".";
            }
        }

        private static string MainAssemblyLocation
        {
            get
            {
                return SystemUtil.GetMainAssembly().Location;
            }
        }


    }
}
