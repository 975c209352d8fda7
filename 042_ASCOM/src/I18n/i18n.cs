/*
 * Loads id-to-text tables from XML files embedded in the executing assembly and answers lookups
 * from them. The English table loads first; if it yields nothing, en_ is null and no local table
 * is tried. A second table loads only when the current UI culture's lowercase three-letter Windows
 * name is in a fixed list. Lookups try the local table, then English.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Xml;
using System.Reflection;
using System.IO;

namespace ASCOM.I18n
{
    public class i18n
    {
        /// <summary>
        /// English table used as fallback; null when its resource gave no entries.
        /// </summary>
        private Dictionary<string, string> en_;
        /// <summary>
        /// Culture table; null unless the matching resource gave at least one entry.
        /// </summary>
        private Dictionary<string, string> local_;

        public i18n(string ns)
        {
            this.en_ = new Dictionary<string, string>();
            if (!this.loadxml(this.en_, ns + "Resources.enu.xml"))
            {
                this.en_ = null;
                return;
            }
            // With culture code "deu", the resource name becomes ns + "Resources.deu.xml".
            string ret = Thread.CurrentThread.CurrentUICulture.ThreeLetterWindowsLanguageName.ToLower();
            string[] availableCultures = new[] 
            {
                "chs", "cht", "fra", "deu", "rus", "jpn", "kor",
                "hun", "plk", "trk", "ind", "msl", "esp", "ita",
                "ptb", "nld", "rom", "sve", "fin", "ell", "vit",
                "tha", "ara", "far", "cat", "ukr"
            };
            foreach (string c in availableCultures)
            {
                if (ret == c)
                {
                    this.local_ = new Dictionary<string, string>();
                    // On success the loop stops and local_ is kept; on failure local_ is reset to
                    // null.
                    if (this.loadxml(this.local_, ns + "Resources." + ret + ".xml"))
                        break;
                    this.local_ = null;
                    return;
                }
            }
        }

        public bool local
        {
            get
            {
                return (this.local_ != null);
            }
        }

        /// <summary>
        /// Yields null when neither table holds the id.
        /// </summary>
        public string fromid(string id)
        {
            string ret;
            if (this.local_ != null && this.local_.TryGetValue(id, out ret))
                return ret;
            this.en_.TryGetValue(id, out ret);
            return ret;
        }

        /// <summary>
        /// Reads child elements of the root "i18n" that carry non-empty "id" and "val" attributes;
        /// a repeated id makes Add throw.
        /// </summary>
        private bool loadxml(Dictionary<string, string> dir, string filename)
        {
            XmlDocument file = new XmlDocument();
            file.XmlResolver = null;
            Assembly asm = Assembly.GetExecutingAssembly();
            Stream st = asm.GetManifestResourceStream(filename);
            file.Load(st);
            XmlNode root = file.SelectSingleNode("i18n");
            if (root == null)
                return false;
            XmlNodeList items = root.ChildNodes;
            if (items == null || items.Count == 0)
                return false;
            for(int i=0;i<items.Count;i++)
            {
                XmlAttributeCollection atts = items.Item(i).Attributes;
                if (atts == null || atts.Count < 2)
                    continue;
                XmlAttribute att = atts["id"];
                if (att == null || att.Value.Length == 0)
                    continue;
                XmlAttribute att2 = atts["val"];
                if (att2 == null || att2.Value.Length == 0)
                    continue;
                dir.Add(att.Value, att2.Value);
            }
            return (dir.Count>0);
        }
    }
}
