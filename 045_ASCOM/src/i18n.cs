/*
 * Loads id-to-text tables from XML files embedded in the executing assembly. The English table
 * loads first, then a table for the current UI culture's three-letter Windows language name if
 * that name is in the fixed list. fromid looks up the local table first and falls back to English.
 * local tells callers whether a translated table is in use.
 */
using System;
using System.Xml;
using System.Reflection;
using System.Threading;
using System.Collections.Generic;

internal class i18n
{
    private Dictionary<string, string> en_;
    private Dictionary<string, string> local_;

    public i18n(string ns) {
        en_ = new Dictionary<string, string>();
        if(!loadxml(en_, ns + "Resources.enu.xml")) {
            en_ = null;
            return;
        }

        // https://msdn.microsoft.com/en-us/library/ms533052(v=vs.85).aspx
        // https://msdn.microsoft.com/en-us/library/system.globalization.cultureinfo.threelettewindowslanguagename(v=vs.110).aspx
        string cul = Thread.CurrentThread.CurrentUICulture.ThreeLetterWindowsLanguageName.ToLower();
        string[] langs = new string[]{"chs", "cht", "fra", "deu", "rus", "jpn", "kor", "hun", "plk", "trk",
            "ind", "msl", "esp", "ita", "ptb", "nld", "rom", "sve", "fin", "ell", "vit", "tha", "ara", "far", "cat",
            "ukr"};
        for(int i = 0; i < langs.Length; ++i) {
            if(cul == langs[i]) {
                local_ = new Dictionary<string, string>();
                // A matching culture whose file loads stops the search; if its file fails, local_
                // is cleared and only English stays in use.
                if(loadxml(local_, ns + "Resources." + cul + ".xml"))
                    break;
                local_ = null;
                return;
            }
        }
    }

    public bool local
    {
        get { return local_ != null; }
    }

    public string fromid(string id)
    {
        string s;
        if(local_ != null && local_.TryGetValue(id, out s))
            return s;
        // An id in neither table yields null.
        en_.TryGetValue(id, out s);
        return s;
    }

    /// <summary>
    /// Reads the children of the root i18n element and adds only entries with non-empty id and val
    /// attributes. It returns true only if at least one entry was added, and a repeated id makes
    /// Dictionary.Add throw.
    /// </summary>
    private bool loadxml(Dictionary<string, string> dir, string filename) {
        XmlDocument doc = new XmlDocument();
        // With no resolver, the loader does not fetch external DTDs or entities.
        doc.XmlResolver = null;
        doc.Load(Assembly.GetExecutingAssembly().GetManifestResourceStream(filename));
        XmlNode i18n = doc.SelectSingleNode("i18n");
        if(i18n == null)
            return false;
        XmlNodeList items = i18n.ChildNodes;
        if(items == null || items.Count == 0)
            return false;
        for(int i = 0; i < items.Count; ++i) {
            XmlAttributeCollection attrs = items.Item(i).Attributes;
            if(attrs.Count < 2)
                continue;
            XmlAttribute id = attrs["id"];
            if(id == null || id.Value.Length <= 0)
                continue;
            XmlAttribute val = attrs["val"];
            if(val == null || val.Value.Length <= 0)
                continue;
            dir.Add(id.Value, val.Value);
        }
        return dir.Count > 0;
    }
}
