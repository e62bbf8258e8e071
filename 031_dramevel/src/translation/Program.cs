using System;
using System.IO;
using System.Text;
using System.Xml.Serialization;
using dramevel.nw.nwbc.translation.implementation;

namespace translation
{
    /// <summary>
    /// Start of the translation converter, as described by <see cref="TextUtil.GetHelpText"/>:
    /// "s &lt;target txt&gt;" turns the master texts (the embedded nwbcv2 resource) into the language text file at the
    /// target path, the slim XML beside it (same name, .xml) and NwbcTextID.cs in the current folder;
    /// "d &lt;xml mask&gt; &lt;out dir&gt;" turns each slim XML file into a language text file of the same name in out dir.
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            var serializer = new XmlSerializer(typeof(SlimText));
            if (args.Length == 2 && args[0] == "s")
            {
                using (var reader = new StreamReader(new MemoryStream(Encoding.UTF8.GetBytes(Resources.nwbcv2))))
                {
                    SlimText text = TextUtil.ParseMasterLanguageFile(reader, args[1]);
                    using (var writer = new StreamWriter(Path.ChangeExtension(args[1], ".xml")))
                    {
                        serializer.Serialize(writer, text);
                    }
                }
                return 0;
            }
            if (args.Length == 3 && args[0] == "d")
            {
                string folder = Path.GetDirectoryName(args[1]);
                foreach (string file in Directory.GetFiles(folder == "" ? "." : folder, Path.GetFileName(args[1])))
                {
                    SlimText text;
                    using (var reader = new StreamReader(file))
                    {
                        text = (SlimText)serializer.Deserialize(reader);
                    }
                    text.WriteTxtFile(Path.Combine(args[2], Path.GetFileNameWithoutExtension(file) + ".txt"));
                }
                return 0;
            }
            Console.WriteLine(TextUtil.GetHelpText());
            return 1;
        }
    }
}
