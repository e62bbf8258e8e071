using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using dramevel.nw.nwbc.translation.implementation;
using dramevel.nw.nwbc.util;
using dramevel.nw.nwbc.util.trace;

namespace dramevel.nw.nwbc.translation.api
{
    /// <summary>
    /// Manages the translation of texts for NWBC.
    /// </summary>
    public class Translation
    {
        /// <summary>
        /// Only the static members are used from outside; the single instance exists just to hold
        /// the text map.
        /// </summary>
        private Translation()
        {
        }

        /// <summary>
        /// Returns the text with the given id.
        /// </summary>
        /// <param name="id">the id of the text that should be returned.</param>
        /// <param name="replacements">these object will be inserted into the text where you find a %n.
        /// The first replacement will be used for %0, the second for %1 and so on.</param>
        /// <returns>the corresponding text. It returns $$UndefinedText_id$$ if no text with the 
        /// given id was found.</returns>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static string Get(NwbcTextID id, params object[] replacements)
        {
            // The dummy id marks a call site whose text has no entry yet; the calling method is
            // logged so it can be found, and the lookup still goes ahead.
            if (id == NwbcTextID.SH_TODO_DUMMY_ID)
            {
                string currentMethod = Scope.Current(1);
                Log.Error("Translation missing in ", currentMethod);
            }
            // An empty map means no refill has happened yet, so the texts are loaded once with an
            // empty login language.
            if (INSTANCE._idToText.Count == 0)
            {
                Refill_F("");
            }
            string strTranslation;
            if (id != null)
            {
                INSTANCE._idToText.TryGetValue(id, out strTranslation);
                // A missing key and a text that is not set are treated alike, so an unknown id
                // shows up on screen as $$UndefinedText_...$$ instead of throwing.
                if (!strTranslation.IsSet())
                {
                    return "$$UndefinedText_" + id + "$$";
                }
                else
                {                    
                    // Placeholders are filled in order: replacement 0 goes into %0, 1 into %1.
                    // With eleven or more replacements, filling %1 also changes "%10" into the
                    // first replacement followed by "0".
                    for (int i = 0; i < replacements.Length; i++)
                    {
                        object replacement = replacements[i];
                        if (replacement == null)
                        {
                            Log.Error("Error: empty replacement #", i, ": ", id, " -> ", strTranslation);
                            // A null replacement is logged and shown as "?", so the caller still
                            // gets text instead of an exception from ToString.
                            replacement = "?";
                        }
                        string replacementString = replacement.ToString();
                        string placeHolder = "%" + i;
                        if (strTranslation.Contains(placeHolder))
                        {
                            strTranslation = strTranslation.Replace("%" + i, replacementString);                            
                        }
                        else
                        {
                            // A replacement with no matching placeholder is logged and dropped;
                            // the text is still returned.
                            Log.Error("Error: translation without placeholder #", i, ": ", id, " -> ", strTranslation);
                        }
                    }                    
                    return strTranslation;
                }
            }
            else
            {
                strTranslation = "Text wasn not found";
            }
            return strTranslation;
        }
        
        /// <summary>
        /// The currently refilled language. May be the empty string if the languages weren't initialized yet.
        /// </summary>
        public static string CurrentLanguage
        {
            get;
            private set;
        }

        /// <summary>
        /// Ensures that the current set of translations was loaded.
        /// </summary>
        /// <param name="loginLang">the main language used during user login, may be empty.</param>
        public static void Refill_F(string loginLang)
        {
            using (new Footprint())
            {
                // A reload is skipped only for the same non-empty language, so an empty language
                // always reloads.
                if (loginLang.IsSet() && loginLang.Equals(CurrentLanguage))
                {
                    return;
                }
                // The language is stored and the old texts are cleared before loading, so any id
                // with no text in the new language reads as undefined.
                CurrentLanguage = loginLang;                
                INSTANCE._idToText.Clear();
                I18N.ResourceManager manager = I18N.GetManager(TRANSLATION_RESOURCE);
                if (manager == null)
                {
                    // The first call registers the resource with the master language files found
                    // under the lang folder.
                    new I18N.ResourceManager(TRANSLATION_RESOURCE, MASTER_LANGUAGE_FILE);
                }
                // Only ids that have already been constructed are loaded, so every NwbcTextID has
                // to exist before the refill.
                foreach (NwbcTextID id in NwbcTextID.AllInstances.Values)
                {
                    string text = I18N.Get(TRANSLATION_RESOURCE, id._codeId, loginLang);
                    if (text.IsSet())
                    {
                        INSTANCE._idToText[id] = text;
                    }
                }
                Fire_Refilled();
            }
        }

        private static void Fire_Refilled()
        {
            using (new Footprint())
            {
                // Both events are raised after every refill, the EventHandler one first, with a
                // null sender.
                if (Refilled2 != null)
                {
                    Refilled2(null, EventArgs.Empty);
                }
                if (Refilled != null)
                {
                    Refilled();
                }
            }
        }

        /// <summary>
        /// This delegate is used when a refill has been done.
        /// </summary>
        public delegate void SimpleDelegate();

        /// <summary>
        /// This event is called when the text database has been refilled.
        /// </summary>
        public static event SimpleDelegate Refilled;
        
        /// <summary>
        /// This event is called when the text database has been refilled.
        /// </summary>
        public static event EventHandler Refilled2;

        private static readonly Translation INSTANCE = new Translation();

        private const string TRANSLATION_RESOURCE = "NWBCV2";

        private const string MASTER_LANGUAGE_FILE = @".\lang\NWBCV2*.txt";

        /**
         * Mapping from id to strings.
         */
        private readonly Dictionary<NwbcTextID, string> _idToText = new Dictionary<NwbcTextID, string>();
    }
}
