/*
 * Converts translation texts between a comma-separated master list, an XML-serializable object
 * model and space-aligned text files, and generates a C# class of text IDs.
 * ParseMasterLanguageFile reads the master list into a SlimText with one group per line, writes it
 * out with WriteTxtFile and emits NwbcTextID.cs. ParseTxtFile instead merges comma lines into one
 * group per text type. The GroupName setter runs every group name through SlimTypes.getType, so
 * parsed and deserialized groups carry the four-letter form.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Web;
using System.Xml.Serialization;
using dramevel.nw.nwbc.translation.implementation;
using dramevel.nw.nwbc.util;
using translation;

[assembly: AssemblyPatchLevelAttribute("0001")]

/// <summary>
/// Assembly-level marker carrying a patch-level string, applied above with "0001" and readable
/// through reflection on the assembly.
/// </summary>
[ComVisible(true)]
[AttributeUsage(AttributeTargets.Assembly, Inherited = false)]
public sealed class AssemblyPatchLevelAttribute : Attribute
{
    public AssemblyPatchLevelAttribute(string patchLevel)
    {
        PatchLevel = patchLevel;
    }

    public string PatchLevel { get; }
}

namespace translation
{
    public static class TextUtil
    {
        private const string MasterlanguageFilename = "nwbcv2.txt";

        /// <summary>
        /// Reads comma lines of token, max length, text and group into groups merged by short type
        /// code; lines starting with "_" or "!" are skipped. For example, types XBUT, TITLE, XBUT
        /// give two groups in first-seen order: XBUT with two elements and XTIT with one. A file
        /// with no usable line returns null, and an unknown long type name throws.
        /// </summary>
        public static List<SlimTextGroupElement> ParseTxtFile(string file)
        {
            string[] allLines = File.ReadAllLines(file);
            
            bool firstAssessment = true;
            
            List<SlimTextGroupElement> slimTextGroupElements = null;
            
            foreach (var line in allLines)
            {
                if (line.StartsWith("_") || line.StartsWith("!")) continue;

                var split = Split(line);
                string token = split[0];
                string maxLength = split[1];
                string text = split[2];
                string group = split[3];

                // The token becomes the translation ID; the constructor takes text first, then max
                // length, then ID.
                SlimTextElement slimTextElement = new SlimTextElement(text, maxLength, token);
                
                if (firstAssessment)
                {
                    // The first group is created empty here; the search loop below adds this
                    // line's element to it.
                    SlimTextGroupElement slimTextGroupElement = new SlimTextGroupElement(group);
                    slimTextGroupElements = new List<SlimTextGroupElement> { slimTextGroupElement };
                    
                    firstAssessment = false;
                }

                foreach (var slimTextGroupElement in slimTextGroupElements)
                {
                    if (slimTextGroupElement.GroupName == SlimTypes.getType(group))
                    {
                        slimTextGroupElement.SetSlimTextList(slimTextElement);
                        // Clearing group marks the line as placed, so no new group is created
                        // below.
                        group = null;
                        break;
                    }
                }

                if (group != null)
                {

                    SlimTextGroupElement slimTextGroupElement = new SlimTextGroupElement(group);
                    slimTextGroupElements.Add(slimTextGroupElement);
                    slimTextGroupElement.SetSlimTextList(slimTextElement);
                }
                
            }

            return slimTextGroupElements;
        }

        /// <summary>
        /// Tokenizes the aligned language-file layout. A token ends at a space that follows a
        /// non-space, and a double-quoted run is one token kept verbatim, spaces included. For
        /// example, T_SAVE, padding and then 255 "Save as" give T_SAVE, 255 and Save as. A token is
        /// emitted only at such a space or at a closing quote.
        /// </summary>
        public static string[] SplitBySpace(string line)
        {
            List<string> split = new List<string>();
            StringBuilder builder = new StringBuilder();

            bool inQuotes = false;
            for (int i = 0; i < line.Length; i++)
            {
                char currentChar = line[i];

                if (inQuotes)
                {
                    if (currentChar == '"')
                    {
                        // A quote preceded by a backslash stays in the token, and so does the
                        // backslash itself, so \" comes out as \".
                        bool isEscaped = i > 0 && line[i-1] == '\\';
                        if (!isEscaped)
                        {
                            inQuotes = false;
                            split.Add(builder.ToString());
                            builder.Length = 0;
                        }
                        else
                        {
                            builder.Append(currentChar);
                        }
                    }
                    else
                    {
                        builder.Append(currentChar);
                    }
                }
                else if (currentChar == '"')
                {
                    inQuotes = true;
                    builder.Length = 0;
                }
                else if (currentChar == ' ')
                {
                    // Only the first space of a run ends a token, so alignment padding adds no
                    // empty fields.
                    if (line[i - 1] != ' ')
                    {
                        split.Add(builder.ToString().Trim());
                        builder.Length = 0;
                    }
                }
                else
                {
                    builder.Append(currentChar);
                }
            }

            return split.ToArray();
        }
        
        /// <summary>
        /// Splits on commas with double-quoted fields; for example a,"b, c",d gives a, "b, c" and
        /// d.
        /// </summary>
        public static string[] Split(string line)
        {
            List<string> split = new List<string>();
            StringBuilder builder = new StringBuilder();

            bool inQuotes = false;
            // Set when a quoted field closes, so that the next comma or the end of the line does
            // not add an extra empty field after it.
            bool justAddedQuote = false;
            for (int i = 0; i < line.Length; i++)
            {
                char currentChar = line[i];

                if (inQuotes)
                {
                    if (currentChar == '"')
                    {
                        bool isEscaped = i > 0 && line[i-1] == '\\';
                        if (!isEscaped)
                        {
                            inQuotes = false;
                            split.Add(builder.ToString());
                            builder.Length = 0;
                            justAddedQuote = true;
                        }
                        else
                        {
                            builder.Append(currentChar);
                        }
                    }
                    else
                    {
                        builder.Append(currentChar);
                    }
                }
                else if (currentChar == '"')
                {
                    inQuotes = true;
                    // Any unquoted text before the opening quote is discarded, and quoted content
                    // is not trimmed, unlike unquoted fields.
                    builder.Length = 0;
                }
                else if (currentChar == ',')
                {
                    if (!justAddedQuote)
                    {
                        // Unquoted fields are trimmed, so " a , b" gives a and b; nothing between
                        // two commas gives an empty string.
                        split.Add(builder.ToString().Trim());
                    }
                    justAddedQuote = false;
                    builder.Length = 0;
                }
                else
                {
                    builder.Append(currentChar);
                }
            }

            // Adds the last field unless it was quoted and already added. A line without commas
            // gives one field, and an empty line gives a single empty string.
            if (!justAddedQuote)
            {
                split.Add(builder.ToString().Trim());
            }

            return split.ToArray();
        }

        /// <summary>
        /// Parses the master list, where each line holds code ID, translation ID, max length, text
        /// and group. Empty lines and lines starting with \\, // or # are skipped. Every kept line
        /// becomes a group of its own; groups are not merged. The result is written as a
        /// space-aligned text file at path, and NwbcTextID.cs is regenerated from the code-ID map.
        /// </summary>
        public static SlimText ParseMasterLanguageFile(StreamReader reader, string path)
        {
            SlimText sText = new SlimText();
            
            Dictionary<string, string> codeIdToTranslationId = new Dictionary<string, string>();

            while (!reader.EndOfStream)
            {
                var line = reader.ReadLine();
                if (line == null) break;

                if (!line.StartsWith(@"\\") && !line.StartsWith("//") && !line.Equals("") && !line.StartsWith("#")) //skip lines which are only comments
                {
                    var split = Split(line);
                    var key = split[0];
                    var translationID = split[1];
                    int oldCount = codeIdToTranslationId.Count;
                    //if a code ID is not unique but mapped to different translation IDs, we just use the last one
                    codeIdToTranslationId[key] = translationID;
                    // The dictionary did not grow, so key was already present; the error is
                    // reported, but the line is still added to the body.
                    if (oldCount == codeIdToTranslationId.Count)
                    {
                        string errStr = " Error: text file: nwbcv2.txt contains duplicate keys: " + key;
                        Console.WriteLine(errStr);
                        dramevel.nw.nwbc.util.trace.Log.Error(errStr);
                    }

                    var maxLength = split[2];
                    var text = split[3];
                    var group = split[4];

                    // getType validates and shortens the group name; the GroupName setter applies
                    // it again, which leaves a four-letter code unchanged.
                    SlimTextGroupElement slimGrp = new SlimTextGroupElement(SlimTypes.getType(group));
                    slimGrp.SetSlimTextList(new SlimTextElement(text, maxLength, translationID));
                    sText.body.groups.Add(slimGrp);
                }
            }

            sText.WriteTxtFile(path);

            GenerateNwbcTextIdEnum(codeIdToTranslationId);
            
            return sText;
        }

        /// <summary>
        /// Writes the C# source of a class with one static field per code ID into NwbcTextID.cs in
        /// the current working directory, replacing any earlier file. AllInstances is emitted
        /// before those fields, so it is initialized before their constructors add to it. For
        /// example, Save mapped to T_SAVE yields public static NwbcTextID Save = new
        /// NwbcTextID("Save", "T_SAVE"). Each code ID is written unescaped as an identifier, so it
        /// must be a valid C# name.
        /// </summary>
        private static void GenerateNwbcTextIdEnum(Dictionary<string, string> codeIdToTranslationId)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendLine("using System.Collections.Generic;");
            sb.AppendLine();
            sb.AppendLine("namespace dramevel.nw.nwbc.translation.api");
            sb.AppendLine("{");
            sb.AppendLine("\tpublic class NwbcTextID");
            sb.AppendLine("\t{");
            sb.AppendLine("\t\tinternal string _codeId;");
            sb.AppendLine("\t\tinternal string _translationId;");
            sb.AppendLine("\t\tinternal static Dictionary<string, NwbcTextID> AllInstances = new Dictionary<string, NwbcTextID>();");
            sb.AppendLine();
            sb.AppendLine("\t\tpublic override string ToString()");
            sb.AppendLine("\t\t{");
            sb.AppendLine("\t\t\treturn _codeId + \" -> \" + _translationId;");
            sb.AppendLine("\t\t}");
            sb.AppendLine();
            sb.AppendLine("\t\tpublic static NwbcTextID Get(string id)");
            sb.AppendLine("\t\t{");
            sb.AppendLine("\t\t\tif (!AllInstances.ContainsKey(id)) return null;");
            sb.AppendLine("\t\t\treturn AllInstances[id];");
            sb.AppendLine("\t\t}");
            sb.AppendLine();
            sb.AppendLine("\t\tprivate NwbcTextID(string codeId, string translationId)");
            sb.AppendLine("\t\t{");
            sb.AppendLine("\t\t\tAllInstances[codeId] = this;");
            sb.AppendLine("\t\t\t_codeId = codeId;");
            sb.AppendLine("\t\t\t_translationId = translationId;");
            sb.AppendLine("\t\t}");
            sb.AppendLine();
            foreach (KeyValuePair<string, string> entry in codeIdToTranslationId)
            {
                string codeId = entry.Key;
                string translationId = entry.Value;
                sb.AppendLine("\t\tpublic static NwbcTextID " + codeId + " = new NwbcTextID(\"" + codeId + "\", \"" + translationId + "\");");
            }
            sb.AppendLine("\t}");
            sb.AppendLine("}");

            File.WriteAllText(Path.Combine(".", "NwbcTextID.cs"), sb.ToString());
        }
        
        /// <summary>
        /// Usage text for the converter's serialize (s) and deserialize (d) modes.
        /// </summary>
        public static string GetHelpText()
        {
            string helpText = 
                "Translation Converter Help  \n" +
                "\n" +
                " \t1 Converting from txt-Format to xml-slim-Format\n" +
                " \t\t Command line:  “TranslationConverter.exe s ..\\..\\shell\\NwbcTranslation\\lang\\nwbcv2.txt”  \n" +
                " \t\t\t1-st parameter: “s” - executes translation converter in mode “serialize”   \n" +
                " \t\t\t2-nd parameter: “..\\..\\shell\\NwbcTranslation\\lang\\nwbcv2.txt” - provides target path  \n" +
                " \t\t\t of file which is used for maintenance of translation texts  \n" +
                "\n" +
                " \t2 Converting from xml-slim-Format to txt \n" +
                " \t\t Command line:  “TranslationConverter.exe d ..\\..\\opt\\ntintel\\lang\\nwbcv2*.xml .\\lang”   \n" +
                " \t\t\t 1-st parameter: “d” - executes translation converter in mode “deserialize”   \n" +
                " \t\t\t 2-nd parameter: “..\\..\\opt\\ntintel\\lang\\nwbcv2*.xml” - find all language files of search mask \n" +
                " \t\t\t  which should be converted to txt files   \n" +
                " \t\t\t 3-rd parameter: “.\\lang” is path which defines where converted txt files should be stored.    \n" +
                " ";
            return helpText;
        }

        /// <summary>
        /// Turns each two-character sequence backslash-n into a real line break, so Line1\nLine2 as
        /// typed in a file becomes two lines; a null text throws.
        /// </summary>
        public static string CheckText(string text)
        {
             if (text.Contains("\\n"))
             {
                 return text.Replace("\\n", "\n");
             }
             return text;
        }

        /// <summary>
        /// Version suffix padded to a fixed width, with spaces for the collection name and with
        /// underscores for the content name.
        /// </summary>
        internal static string GetClientVersion(bool forCollectionName)
        {
            if (forCollectionName)
            {
                return "                    4.0";
            }
            return "_____________4.0";
        }
    }

    /// <summary>
    /// Header of the XML document; its public fields are serialized with the fixed defaults set
    /// here.
    /// </summary>
    [Serializable]
    public class SlimHeaderText
    {
        public Locale locale = new Locale();
        public string objType = "line";

        public string collection = "NWBC" + TextUtil.GetClientVersion(true);

        public string domain = "BC";
        public string contentName = "PCTXT_NWBCV2_81a2049c-834f-4f16-8a86-7b99609ed9ca" + TextUtil.GetClientVersion(false);

        public Defaults defaults = new Defaults();

        public class Locale
        {
            public string develLc = "EN";
            public string contentLc = "EN";
        }

        public class Defaults
        {
            /// <summary>
            /// Default maximum text length written into the header.
            /// </summary>
            public string maxL = "255";
        }
    }

    /// <summary>
    /// Root of the XML document, holding the header and a body of text groups; it also writes the
    /// space-aligned text form.
    /// </summary>
    [Serializable]
    [XmlRoot("slim")]
    public class SlimText
    {
        public SlimHeaderText header;

        [XmlAttribute]
        public string slimEd = "1.0";

        public Body body = new Body();

        public SlimText()
        {
            this.header = new SlimHeaderText();
        }

        public void WriteTxtFile(string filePath)
        {
            // The array is sized from the group counts, so every group needs a non-null
            // SlimTextList; SetSlimTextList ensures this for groups built by the parsers.
            string[] allllines = new string[body.IdentifyLinesCount()];
            int counter = 0;

            foreach (var group in body.groups)
            {
                foreach (var stext in group.SlimTextList)
                {
                    // A missing max length is written as 999.
                    string textLength = stext.MaxLength ?? "999";
                    // HTML entity references are decoded before writing, e.g. &amp; becomes &.
                    string decodedHtmlString = stext.Text.IsSet() ? HttpUtility.HtmlDecode(stext.Text) : stext.Text;
                    
                    // Column layout: the translation ID is padded to 33 characters and the max
                    // length to 4, followed by the quoted text. For example, T_SAVE is followed by
                    // 27 spaces, then 255, one space and "Save". AddEmptySpace gives at least one
                    // space, so an ID of 33 or more characters still stays separate from the
                    // length.
                    string newTxtLine = stext.TranslationlID + AddEmptySpace(33 - stext.TranslationlID.Length) + textLength + AddEmptySpace(4 - textLength.Length) 
                        + $"\"{decodedHtmlString}\"";
                    allllines[counter] = newTxtLine;
                    counter++;
                }
            }
            
            // Creates the target directory when it does not exist; File.WriteAllLines replaces an
            // existing file.
            if (!Directory.Exists(Path.GetDirectoryName(filePath)))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(filePath));
            }
            File.WriteAllLines(filePath, allllines, Encoding.UTF8);
        }

        /// <summary>
        /// Returns spaceCount spaces but never fewer than one, because the loop body runs before
        /// the test: AddEmptySpace(0) and AddEmptySpace(-3) both return one space.
        /// </summary>
        public string AddEmptySpace(int spaceCount)
        {
            string emptySpace = "";
            int counter = 1;
            do
            {
                emptySpace += " ";
                counter++;
            } while (counter <= spaceCount);
            return emptySpace;
        }

        public class Body
        {
            /// <summary>
            /// Serialized as repeated loGrp elements directly under the body, with no wrapping list
            /// element.
            /// </summary>
            [XmlElement("loGrp")]
            public List<SlimTextGroupElement> groups = new List<SlimTextGroupElement>();

            /// <summary>
            /// Stores the caller's list itself, so later changes to that list show up in the body.
            /// </summary>
            public void SetGroups(List<SlimTextGroupElement> groups)
            {
                this.groups = groups;
            }


            /// <summary>
            /// Total number of text elements across all groups, one output line each.
            /// </summary>
            public int IdentifyLinesCount() 
            {
               int linesCount = 0;
               foreach (var group in groups)
               {
                   linesCount += group.SlimTextList.Count;
               }
               return linesCount;
            }
        }
    }

    /// <summary>
    /// One text with its translation ID and max length, serialized as the attributes tK and maxL
    /// and a loC element.
    /// </summary>
    [Serializable]
    public class SlimTextElement
    {
        private string _translationID;
        private string _maxLength;
        private string _text;

        [XmlAttribute(AttributeName = "tK")]
        public string TranslationlID
        {
            get
            {
                return this._translationID;
            }
            set
            {
                this._translationID = value;
            }
        }

        [XmlAttribute(AttributeName = "maxL")]
        public string MaxLength
        {
            get
            {
                return this._maxLength;
            }
            set
            {
                this._maxLength = value;
            }
        }

        [XmlElement("loC")]
        public string Text
        {
            get
            {
                return _text;
            }
            set
            {
                _text = value;
            }
        }

        /// <summary>
        /// Parameterless constructor used by XmlSerializer when reading elements.
        /// </summary>
        public SlimTextElement()
        {
        }

        /// <summary>
        /// Arguments come in the order text, max length, translation ID, which differs from the
        /// field order of the input files.
        /// </summary>
        public SlimTextElement(string text, string maxLength, string translationlID)
        {
            Text = text;
            MaxLength = maxLength;
            TranslationlID = translationlID;
        }
    }

    /// <summary>
    /// A group of texts of one type, serialized as loGrp with grpClass and grpName attributes and
    /// lo child elements.
    /// </summary>
    [Serializable]
    [XmlType(TypeName = "loGrp")]
    public class SlimTextGroupElement
    {
        private string _groupName;
        [XmlAttribute(AttributeName = "grpClass")]
        public string GroupClass = "textType";
        private List<SlimTextElement> _slimTextList;
        

        [XmlAttribute(AttributeName = "grpName")]
        public string GroupName
        {
            get
            {
                return this._groupName;
            }
            // Every assignment, including one made by XML deserialization, goes through getType. A
            // long type name is therefore stored as its four-letter code, and an unknown long name
            // throws.
            set
            {
                _groupName = SlimTypes.getType(value);
            }
        }

        [XmlElement("lo")]
        public List<SlimTextElement> SlimTextList
        {
            get
            {
                return this._slimTextList;
            }
            set
            {
                this._slimTextList = value;
            }
        }

        /// <summary>
        /// Appends one element and creates the list on first use; despite the name, it never
        /// replaces the list.
        /// </summary>
        public void SetSlimTextList(SlimTextElement textElement)
        {
            if (_slimTextList != null)
            {
                _slimTextList.Add(textElement);
            }
            else
            {
                _slimTextList = new List<SlimTextElement>();
                _slimTextList.Add(textElement);
            }
        }

        /// <summary>
        /// The name goes through the GroupName setter, so it is shortened or rejected here.
        /// </summary>
        public SlimTextGroupElement(String grpName)
        {
            GroupName = grpName;
        }

        private SlimTextGroupElement() {}
    }

    /// <summary>
    /// Maps long text-type names to their four-letter codes.
    /// </summary>
    public static class SlimTypes
    {
        private const String BULLET_LIST_ITEM_SHORT = "XBLI";
        private const String PUSHBUTTON_TEXT = "XBUT";
        private const String LABEL_FOR_CHECKBOX = "XCKL";
        private const String COLUMN_HEADER = "XCOL";
        private const String FIELD_LABEL = "XFLD";
        private const String GROUP_TITLE = "XGRP";
        private const String HYPERLINK_TEXT = "XLNK";
        private const String LOG_ENTRY_SHORT = "XLOG";
        private const String DROPDOWN_LIST_ITEM = "XLST";
        private const String MENU_HEADER = "XMEN";
        private const String MENU_ITEM = "XMIT";
        private const String MESSAGE_TEXT_SHORT = "XMSG";
        private const String LABEL_FOR_RADIOBUTTON = "XRBL";
        private const String SELECTION_TEXT = "XSEL";
        private const String TABSTRIP_TEXT = "XTBS";
        private const String TITLE = "XTIT";
        private const String QUICK_INFO_TEXT = "XTOL";
        private const String TREE_NODE_TEXT = "XTND";
        private const String GENERAL_TEXT_SHORT = "XTXT";
        private const String BULLET_LIST_ITEM_LONG = "YBLI";
        private const String DEFINITION = "YDEF";
        private const String DESCRIPTION = "YDES";
        private const String INSTRUCTION = "YINS";
        private const String GENERAL_TEXT_LONG = "YTXT";
        private const String LOG_ENTRY_LONG = "YLOG";
        private const String TICKER = "YTIC";
        private const String MESSAGE_TEXT_LONG = "YMSG";
        private const String INFORMATION = "YINF";
        private const String TECHNICAL_TEXT = "YTEC";

        /// <summary>
        /// Names shorter than five characters are returned unchanged, so codes such as XBUT pass
        /// through. Longer names must match one of the cases, e.g. MENU_ITEM gives XMIT; anything
        /// else, such as a five-letter code or a misspelled name, throws. A null name throws at the
        /// length check.
        /// </summary>
        public static String getType(String type)
        {
            if(type.Length < 5) return type;
            
            switch (type)
            {
                case "BULLET_LIST_ITEM_SHORT":
                    return BULLET_LIST_ITEM_SHORT;
                case "PUSHBUTTON_TEXT":
                    return PUSHBUTTON_TEXT;
                case "LABEL_FOR_CHECKBOX":
                    return LABEL_FOR_CHECKBOX;
                case "COLUMN_HEADER":
                    return COLUMN_HEADER;
                case "FIELD_LABEL":
                    return FIELD_LABEL;
                case "GROUP_TITLE":
                    return GROUP_TITLE;
                case "HYPERLINK_TEXT":
                    return HYPERLINK_TEXT;
                case "LOG_ENTRY_SHORT":
                    return LOG_ENTRY_SHORT;
                case "DROPDOWN_LIST_ITEM":
                    return DROPDOWN_LIST_ITEM;
                case "MENU_HEADER":
                    return MENU_HEADER;
                case "MENU_ITEM":
                    return MENU_ITEM;
                case "MESSAGE_TEXT_SHORT":
                    return MESSAGE_TEXT_SHORT;
                case "LABEL_FOR_RADIOBUTTON":
                    return LABEL_FOR_RADIOBUTTON;
                case "SELECTION_TEXT":
                    return SELECTION_TEXT;
                case "TABSTRIP_TEXT":
                    return TABSTRIP_TEXT;
                case "TITLE":
                    return TITLE;
                case "QUICK_INFO_TEXT":
                    return QUICK_INFO_TEXT;
                case "TREE_NODE_TEXT":
                    return TREE_NODE_TEXT;
                case "GENERAL_TEXT_SHORT":
                    return GENERAL_TEXT_SHORT;
                case "BULLET_LIST_ITEM_LONG":
                    return BULLET_LIST_ITEM_LONG;
                case "DEFINITION":
                    return DEFINITION;
                case "DESCRIPTION":
                    return DESCRIPTION;
                case "INSTRUCTION":
                    return INSTRUCTION;
                case "GENERAL_TEXT_LONG":
                    return GENERAL_TEXT_LONG;
                case "LOG_ENTRY_LONG":
                    return LOG_ENTRY_LONG;
                case "TICKER":
                    return TICKER;
                case "MESSAGE_TEXT_LONG":
                    return MESSAGE_TEXT_LONG;
                case "INFORMATION":
                    return INFORMATION;
                case "TECHNICAL_TEXT":
                    return TECHNICAL_TEXT;
                default:
                    throw new Exception("Wrong text type: " + type);
            }
        }
    }
}
