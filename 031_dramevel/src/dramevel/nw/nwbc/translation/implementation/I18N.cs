/*
 * Loads translated UI texts and looks them up by code ID, with fallbacks for missing languages and
 * entries. A ResourceManager is built in three steps. It first reads the embedded master list into
 * a code-ID table and a master map keyed by translation ID. It then registers itself in the static
 * Managers table under its name. Finally it loads each per-language text file beside the main
 * assembly and fills in any keys that file lacks from the master map. I18N.Get finds a registered
 * manager by name and asks it for a text. The lookup goes from code ID to translation ID to the
 * language map, then to the master map, and finally to the code ID itself.
 */
using System;
using System.Collections;
using System.IO;
using dramevel.nw.nwbc.translation.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;
using translation;

namespace dramevel.nw.nwbc.translation.implementation
{
    public class I18N
    {
        /// <summary>
        /// Captured once, when the class is initialized, from the culture of the thread that first
        /// touches I18N, e.g. "de"; Get uppercases it so it matches the keys built from file names.
        /// </summary>
        private static readonly string LangDefault = System.Threading.Thread.CurrentThread.CurrentCulture.TwoLetterISOLanguageName;

        /// <summary>
        /// Maps a manager name to its ResourceManager. The ResourceManager constructor fills it, so
        /// GetManager returns null for a name whose manager has not been constructed yet.
        /// </summary>
        private static readonly IDictionary Managers = new Hashtable();

        public static ResourceManager GetManager(string name)
        {
            lock (Managers)
            {
                return (ResourceManager)Managers[name];
            }
        }

        /// <summary>
        /// A null, empty or "auto" language means the current culture, e.g. "auto" becomes "DE". If
        /// no manager is registered under name, the call on resourceManager throws.
        /// </summary>
        internal static string Get(string name, string key, string lang)
        {
            ResourceManager resourceManager = GetManager(name);
            if (lang == null || lang.Equals(string.Empty) || lang.ToLowerInvariant().Equals("auto"))
            {
                lang = LangDefault.ToUpperInvariant();
            }
            string s = resourceManager.GetString(lang, key);
            // s is null only when GetString caught an exception, e.g. for a code ID absent from
            // the master list; otherwise it falls back to the master text or the key.
            if (s == null)
            {
                Log.Warn("Resource " + name + ":" + key + " missing");
            }
            return s;
        }

        public class ResourceManager
        {
            private readonly string _name;
            /// <summary>
            /// Language map chosen by the latest GetLangString call; it is reassigned before every
            /// use, so no lookup depends on an earlier one.
            /// </summary>
            private IDictionary _map;
            /// <summary>
            /// Key under which _languages holds the map built from the embedded master list, keyed
            /// by translation ID.
            /// </summary>
            private const string MasterLanguageKey = "$$";
            /// <summary>
            /// Code ID to SlimTextElement from the master list; used to turn a code ID into its
            /// translation ID.
            /// </summary>
            private readonly IDictionary _nwbcIDs = new Hashtable();
            
            /// <summary>
            /// Uppercase language code, e.g. "DE", or MasterLanguageKey, mapped to a table of
            /// translation ID to text.
            /// </summary>
            private readonly IDictionary _languages = new Hashtable();

            public ResourceManager(string name, string searchMask)
            {
                _name = name;

                // _languages was just created, so this branch always creates the master map.
                var master = (IDictionary)_languages[MasterLanguageKey];
                if (master == null)
                {
                    master = new Hashtable();
                    _languages[MasterLanguageKey] = master;
                }
                
                string txtFile = Resources.nwbcv2;
                // Lines are separated by CRLF, so text with bare LF line endings would arrive as a
                // single line.
                string[] lines = System.Text.RegularExpressions.Regex.Split(txtFile, "\r\n");

                foreach (var line in lines)
                {
                    if(line.StartsWith(@"\\") || line.StartsWith("//") || line.Equals("") || line.StartsWith("#")) continue; //skip comments
                    
                    var split = TextUtil.Split(line);
                    
                    // The master resource uses field order code ID, translation ID, max length,
                    // text, so Text holds the text and TranslationlID the translation ID.
                    var text = split[3];
                    var maxLength = split[2];
                    var translationID = split[1];
                    SlimTextElement sElement = new SlimTextElement(text, maxLength, translationID);
                    
                    var key = split[0];
                    // A repeated code ID overwrites the earlier element, so the last line wins.
                    _nwbcIDs[key] = sElement;
                    
                    // The master map is keyed by translation ID, and the two-character sequence
                    // backslash-n in the text becomes a real line break.
                    master[translationID] = TextUtil.CheckText(sElement.Text);
                }

                if (Managers != null)
                {
                    // Registered before the language files are read, so GetManager can reach this
                    // manager even when reading them fails below.
                    Managers[name] = this;
                }
                
                //Also read the individual text files which are specified by the searchMask so that it is possible to modify the texts
                string assemblyPath = SystemUtil.GetMainAssembly().Location;
                string assemblyDirectory = Path.GetDirectoryName(assemblyPath);
                if (assemblyDirectory == null) return;
                
                try
                {
                    string[] dll = Directory.GetFiles(assemblyDirectory, searchMask);
                    // At most one entry is nulled. An empty match list makes FilterMasterLanguage
                    // throw at files[0], which lands in the catch below.
                    dll = FilterMasterLanguage(dll);
                     
                    foreach (var textFilePath in dll)
                    {
                        if (textFilePath == null) continue;
                        
                        string langFromFileName = Path.GetFileNameWithoutExtension(textFilePath);
                        
                        string lang;
                        // The language code comes from the file name. "nwbcv2_de" gives "de" from
                        // its last two characters, while "_zh_cn" and "_zh_tw" names give "zh" and
                        // "zf", so the two Chinese variants get distinct keys.
                        if(langFromFileName.ToLowerInvariant().Contains("_zh_cn"))
                        {
                            lang = "zh";
                        }
                        else if(langFromFileName.ToLowerInvariant().Contains("_zh_tw"))
                        {
                            lang = "zf";
                        }
                        else
                        {
                            lang = langFromFileName.Substring(langFromFileName.Length - 2, 2);
                        }
		                lang = lang.ToUpperInvariant();
                        
                        // Files that share a language code add to the same map.
                        var map = (IDictionary)_languages[lang];
                        if (map == null)
                        {
                            map = new Hashtable();
                            _languages[lang] = map;
                        }
                        // Language files use the space-aligned layout written by
                        // SlimText.WriteTxtFile: translation ID, max length, quoted text.
                        lines = File.ReadAllLines(textFilePath, System.Text.Encoding.UTF8);
                        
                        foreach (var sLine in lines)
                        {
                            if(sLine.StartsWith("_")) continue;
                            
                            var split = TextUtil.SplitBySpace(sLine);
                            
                            try
                            {
                                // Keyed by the translation ID in field 0, with the text from field
                                // 2; a later line with the same ID overwrites the earlier one.
                                map[split[0]] = TextUtil.CheckText(split[2]);
                            }
                            catch(IndexOutOfRangeException e)
                            {
                                // An empty line, or one with fewer than three fields, stops
                                // reading this file. The entries read so far are kept, and the
                                // master fill below still runs.
                                DebugUtil.IgnoreException(e, "Failed to CheckText: " + sLine);
                                //Don't record this specific exception, since it is not relevant.
                                break;
                            }
                        }

                        // Copies every master text whose translation ID this file lacks. For
                        // example, 100 master IDs and 97 in the file add 3 entries and log one
                        // warning. Afterwards every master ID has an entry in this language's map.
                        int controlCounter = 0;
                        var masterEnumerator = ((Hashtable)_languages[MasterLanguageKey]).GetEnumerator();
                        while (masterEnumerator.MoveNext())
                        {
                            string textm = masterEnumerator.Value.ToString();
                            string key = masterEnumerator.Key.ToString();
                            if (!map.Contains(key))
                            {
                                map[key] = TextUtil.CheckText(textm);
                                controlCounter++;
                            }
                        }
                        if(controlCounter > 0)
                        {
                            Log.Warn($"{controlCounter} translation keys for language \"{lang}\" are missing");
                        }
                    }
                }
                catch (Exception ex)
                {
                    // If we are running in VS and opened the project, we don't have the language files.
                    // So we will get an exception as soon as we try to get the files from the out-folder.
                    // That means we try to read the files but don't find any, that is why there is an exception.
                    // Since that behavior is expected we will not log it.
                    bool isRunningInVisualStudio = assemblyDirectory.IsSet() && (assemblyDirectory.ToLowerInvariant().Contains("\\out\\") || assemblyDirectory.ToLowerInvariant().EndsWith("\\out"));
                    
                    // Any exception from the whole loading loop is silenced under such a folder,
                    // not only a missing file.
                    if (!isRunningInVisualStudio)
                    {
                        Log.LogException(ex, "Language files couldn't be read");
                    }
                }
            }

            /// <summary>
            /// Falls back to the master text when the chosen language map has no entry. Any
            /// exception, such as for an unknown code ID, is logged and yields null.
            /// </summary>
            public string GetString(string lang, string key)
            {
                try
                {
                    var translation = GetLangString(lang, key);
                    return translation ?? GetDefaultString(key);
                }
                catch (Exception e)
                {
                    Log.LogException(e, "Text with key: " + key + "couldn't be found");
                    return null;
                }
            }

            private string GetDefaultString(string key)
            {
                // Stored language keys come from two-character file suffixes or "$$", so ""
                // selects the master map.
                var translation = GetLangString("", key);
                return translation ?? key; // As default, we can use the code side ID, since it is set in the translated application logic.
            }

            private string GetLangString(string lang, string key)
            {
                // A language with no loaded file, e.g. "FR" when no file ends in "fr", uses the
                // master map.
                _map = (IDictionary)_languages[lang.ToUpperInvariant()] ?? (IDictionary)_languages[MasterLanguageKey];
                // For an unknown code ID, _nwbcIDs returns null and the member access throws;
                // GetString catches that.
                return (string)_map[((SlimTextElement)_nwbcIDs[key]).TranslationlID];
            }

            /// <summary>
            /// Walks the names while their lengths do not grow, nulls the entry just before the
            /// first longer name, and then stops. For example, lengths 15, 15, 12, 15 null the
            /// third entry, while non-increasing lengths change nothing.
            /// </summary>
            private static string[] FilterMasterLanguage(string[] files) {
                int maxLength = files[0].Length;

                for(var i = 0; i < files.Length; i++) {
                    if(maxLength < files[i].Length){
                        files[i-1] = null;
                        break;
                    }
                    maxLength = files[i].Length;
                }
                return files;
            }
        }
    }
}
