// Stand-in for the maker's translator (JALDETO.GUI.CJaldetoPrivateGUITranslator) and its text helpers
// (IKS.DTM.PrivateFunctions.CExtraction): dictionaries are "<name>.xml" files in the DTM folder holding
// <Entry Key="..." en="..." /> elements, one attribute per language.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using IKS.DTM.PrivateFunctions;

namespace JALDETO.GUI
{
    public class CJaldetoPrivateGUITranslator
    {
        private readonly IAppEnvironment m_Env;
        private readonly List<string> m_Files = new List<string>();
        private Dictionary<string, string> m_Entries = new Dictionary<string, string>();

        public CJaldetoPrivateGUITranslator(IAppEnvironment a_env)
        {
            m_Env = a_env;
        }

        /// <summary>Adds the dictionary "<name>.xml" of the DTM folder.</summary>
        public void AddDictionaryFile(string a_name)
        {
            m_Files.Add(a_name);
            RunTranslation(m_Env.Language);
        }

        /// <summary>Loads the entries of all added dictionaries for the language (English where a text is missing).</summary>
        public void RunTranslation(string a_language)
        {
            var entries = new Dictionary<string, string>();
            foreach (var name in m_Files)
            {
                var path = Path.Combine(m_Env.AppPath, name + ".xml");
                if (!File.Exists(path)) continue;
                foreach (var e in XDocument.Load(path).Descendants("Entry"))
                    entries[(string)e.Attribute("Key")] = (string)e.Attribute(a_language ?? "en") ?? (string)e.Attribute("en");
            }
            m_Entries = entries;
        }

        /// <summary>The text for the key; the key itself where the dictionaries have none.</summary>
        public string GetEntry(string a_key)
        {
            string text;
            return a_key != null && m_Entries.TryGetValue(a_key, out text) ? text : a_key;
        }
    }
}

namespace IKS.DTM.PrivateFunctions
{
    public static class CExtraction
    {
        public static string GetTranslatedString(IAppEnvironment a_env, string a_dictionary, string a_key)
        {
            var translator = new JALDETO.GUI.CJaldetoPrivateGUITranslator(a_env);
            translator.AddDictionaryFile(a_dictionary);
            return translator.GetEntry(a_key);
        }

        /// <summary>The text of a value in a value list "v1:text1;v2:text2"; the value itself where the list lacks it.</summary>
        public static string GetNameTextFromValueList(string a_valueList, string a_value)
        {
            foreach (var item in (a_valueList ?? "").Split(';'))
            {
                var i = item.IndexOf(':');
                if (i > 0 && item.Substring(0, i).Trim() == (a_value ?? "").Trim()) return item.Substring(i + 1);
            }
            return a_value;
        }
    }
}
