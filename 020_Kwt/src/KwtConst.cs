/*
 * Holds application-wide constants: product identity strings, culture and interface-language
 * codes, settings key names, defaults, trace markers, punctuation and line-break strings,
 * file-type tags and icon keys. Three static fields compute the assembly location, the application
 * directory and a per-user data folder when the class is first initialised.
 */
using System;
using System.IO;
using System.Reflection;
namespace Kwt {
    static class KwtConst {
        /// <summary>
        /// The enum has four members and no explicit values, so they number 0 to 3 in the order
        /// written.
        /// </summary>
        public enum Role { DST_CURR, SRC_CURR, SRC_PREV, DST_PREV }
        public const string APPL_NAME = "Contoso Knowledge Warehouse Translator";
        public const string APPL_RELEASE = "7.6.";
        public const string APPL_VERSION = "007";
        public const string CULTURE_INFO_NAME_GERMAN = "de-DE";
        public const string CULTURE_INFO_NAME_ENGLISH = "en";
        public const string CULTURE_INFO_NAME_JAPANESE = "ja-JP";
        public const string INTERFACE_LANG_GERMAN = "de";
        public const string INTERFACE_LANG_ENGLISH = "en";
        public const string INTERFACE_LANG_JAPANESE = "ja";
        public const string DEFAULT_USER_ID = "Contoso Ltd";
        /// <summary>
        /// Holds the same value as the int constant below in string form, so the two must be
        /// changed together.
        /// </summary>
        public const string DEFAULT_TIMER_INTERVAL = "5000";
        public const int DEFAULT_REFRESH_TIMER_INTERVAL_INT = 5000;
        public const string SESSION_NUMBER = "SessionNumber";
        public const string USER_ID = "UserID";
        public const string TIMER_INTERVAL = "TimerInterval";
        public const string INTERFACE_LANGUAGE = "InterfaceLanguage";
        public const string LAST_FILE1 = "LastFile1";
        public const string LAST_FILE2 = "LastFile2";
        public const string LAST_FILE3 = "LastFile3";
        public const string LAST_FILE4 = "LastFile4";
        public const string TRACE_FILE = "TraceFile";
        public const string TRACE = "Trace";
        /// <summary>
        /// Holds the name, a space, the release and the version written out in full, so a change to
        /// any of those three constants must be repeated here.
        /// </summary>
        public const string APPL_TITLE = "Contoso Knowledge Warehouse Translator 7.6.007";
        /// <summary>
        /// As a .NET custom numeric format string this pads to eight digits, so 1234 formats as
        /// "00001234".
        /// </summary>
        public const string FILESIZE_PATTERN = "00000000";
        /// <summary>
        /// KwLinks.Parse passes ENTERED and LEFT to its trace at the start and end of the method.
        /// </summary>
        public const string ENTERED = "->";
        public const string LEFT = "<-";
        public const string DOT = ".";
        public const string SPACE = " ";
        public const string ASTERISK = "*";
        public const string APOSTROPHE = "'";
        public const string SLASH = "/";
        public const string BACK_SLASH = "\\";
        public const string LEFT_SQUARE_BRACKET = "[";
        public const string RIGHT_SQUARE_BRACKET = "]";
        public const string RIGHT_PARENTHESIS = ")";
        public const string NUMBER_SIGN = "#";
        public const string EQUALS_SIGN = "=";
        public const string QUOTATION_MARK = "\"";
        public const string DIGIT_ZERO = "0";
        public const string DIGIT_ONE = "1";
        public const string HYPHEN_MINUS = "-";
        public const string SEMICOLON = ";";
        /// <summary>
        /// NEW_LINE is a bare LF, while LINE_BREAK is the Windows CR LF pair.
        /// </summary>
        public const string NEW_LINE = "\n";
        public const string LINE_BREAK = "\r\n";
        public const string DESCRIPTION = "DESCRIPTION";
        public const string HTML = "HTML";
        public const string HTM = "HTM";
        public const string DOC_HTML = "DOC_HTML";
        public const string DOC = "DOC";
        public const string PPT_HTML = "PPT_HTML";
        public const string PPT = "PPT";
        public const string PPT_GRAPH = "PPT_GRAPH";
        public const string VSD_HTML = "VSD_HTML";
        public const string VSD = "VSD";
        public const string THTM = "THTM";
        public const string JS = "JS";
        public const string CSS = "CSS";
        public const string XML = "XML";
        public const string PRIM = "PRIM";
        public const string BAK = "BAK";
        public const string MSG_TR_000008 = " -> ";
        public const string WILDCARD_ANY = "*.*";
        public const string ICON_OPENED = "OPENED";
        public const string ICON_COMPLETED = "COMPLETED";
        public const string ICON_INPROGRESS = "INPROGRESS";
        public const string ICON_TOBETRANSLATED = "TOBETRANSLATED";
        public const string ICON_TRANSLATE = "TRANSLATE";
        public const string ICON_PRIMARY = "PRIMARY";
        public const string ICON_INVISIBLE = "INVISIBLE";

        /// <summary>
        /// Static initialisers run in textual order. PATH must stay above APPL_PATH, or APPL_PATH
        /// would be computed from null.
        /// </summary>
        private static String PATH = Assembly.GetExecutingAssembly().Location;
        public static String APPL_PATH = Path.GetDirectoryName(PATH);
        /// <summary>
        /// The subfolder is joined with a hard-coded backslash, and nothing here creates the
        /// folder.
        /// </summary>
        public static String SAP_KWT_PATH = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) + @"\Contoso\KWTranslator";
    }
}
