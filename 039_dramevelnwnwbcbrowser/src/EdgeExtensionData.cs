namespace dramevel.nw.nwbc.browser
{
    using System;
    using System.IO;
    using System.Linq;
    using System.Security.Cryptography;
    using System.Text;

    /// <summary>A browser extension of the Edge control as the extension pages list it: one found in an extension
    /// folder that can be installed, or (<see cref="InstalledEdgeExtensionData"/>) one the control has installed.</summary>
    public class EdgeExtensionData
    {
        public string Id { get; set; }

        public string Name { get; set; }

        public string Description { get; set; }

        public string Version { get; set; }

        /// <summary>The folder that holds the unpacked extension (its manifest and files).</summary>
        public string Path { get; set; }

        /// <summary>The extension's icon file; null when it has none.</summary>
        public string IconPath { get; set; }

        /// <summary>The extension's options page; null when it has none.</summary>
        public string OptionsPage { get; set; }

        /// <summary>The page the toolbar button opens; null when the button opens none.</summary>
        public string PopupPage { get; set; }

        /// <summary>True when the extension reacts to a click on its toolbar button.</summary>
        public bool HasAction { get; set; }

        public virtual bool Installed => false;

        /// <summary>The installed extension this one is a newer version of; null when it is no update.</summary>
        public InstalledEdgeExtensionData UpdatableExtension { get; set; }
    }

    /// <summary>An extension the Edge control has installed.</summary>
    public class InstalledEdgeExtensionData : EdgeExtensionData
    {
        public override bool Installed => true;

        public bool IsEnabled { get; set; }

        public bool IsInToolbar { get; set; }

        /// <summary>
        /// The hash an administrator allows an extension by: SHA-256 over the extension folder's files (relative
        /// path and content, in ordinal order of the paths), as lower-case hex.
        /// </summary>
        public string ComputeHash()
        {
            string root = System.IO.Path.GetFullPath(Path);
            using (SHA256 sha = SHA256.Create())
            {
                foreach (string file in Directory.GetFiles(root, "*", SearchOption.AllDirectories).OrderBy(f => f, StringComparer.Ordinal))
                {
                    byte[] name = Encoding.UTF8.GetBytes(file.Substring(root.Length).TrimStart('\\', '/').Replace('\\', '/'));
                    sha.TransformBlock(name, 0, name.Length, null, 0);
                    byte[] content = File.ReadAllBytes(file);
                    sha.TransformBlock(content, 0, content.Length, null, 0);
                }
                sha.TransformFinalBlock(new byte[0], 0, 0);
                return string.Concat(sha.Hash.Select(b => b.ToString("x2")));
            }
        }
    }
}
