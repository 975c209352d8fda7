/*
 * Stores driver settings as child elements of a TorlaRio root in one XML file, with each typed
 * property mapping to a fixed element name. Setters turn the value into text and call
 * WriteSettings, which creates the file from a default template when it is missing, updates the
 * matching element or appends a new one, and saves the whole document. Getters call ReadSettings,
 * which yields an empty string for a missing file, root or key or for any read error. They then
 * parse that text, falling back to a per-property default when it is empty or unparseable. A
 * static lock serialises file access among all instances in one process.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Xml;

namespace ASCOM.TorlaRio
{
    /// <summary>
    /// Each get and set reopens and reparses the whole XML file under the per-user AppData folder,
    /// so there is no in-memory cache and no locking between processes.
    /// </summary>
    public class UserSettings
    {
        public UserSettings()
        {
        }

        /// <summary>
        /// Built from the per-user ApplicationData folder, so each Windows user has a separate
        /// file.
        /// </summary>
        private string strXmlFileName = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\TorlaRio\\TorlaRioSettings.xml";
        /// <summary>
        /// Name of the root element; SelectSingleNode with this name finds it only as the
        /// document's top element.
        /// </summary>
        private string strNode = "TorlaRio";
        /// <summary>
        /// One thread at a time reads or saves the file: a save that opens it while another thread
        /// has it open fails and can leave it empty.
        /// </summary>
        private static readonly object fileLock = new object();
        /// <summary>
        /// Compared with what ReadSettings returns for an absent key, so the getters treat an empty
        /// element the same as a missing one.
        /// </summary>
        private string strDefault = "";

        /// <summary>
        /// Stored as given, so the text keeps whatever format the caller used; an absent key reads
        /// back empty.
        /// </summary>
        public string getOrSet_RA
        {
            set
            {
                WriteSettings("RA", value.ToString());
            }
            get
            {
                string strRA = ReadSettings("RA");
                if (strRA == null)
                    return "";
                return strRA;
            }
        }

        public string getOrSet_Dec
        {
            set
            {
                WriteSettings("Dec", value.ToString());
            }
            get
            {
                string strDec = ReadSettings("Dec");
                if (strDec == null)
                    return "";
                return strDec;
            }
        }

        /// <summary>
        /// Every bool setter writes bool.ToString, which is True or False, the only spellings
        /// ReadBoolResult accepts.
        /// </summary>
        public bool isDefPark
        {
            set
            {
                WriteSettings("DefPark", value.ToString());
            }
            get
            {
                return ReadBoolResult("DefPark", true);
            }
        }

        public bool IsUseSerialPort
        {
            set
            {
                WriteSettings("IsUseSerialPort", value.ToString());
            }
            get
            {
                return ReadBoolResult("IsUseSerialPort", true);
            }
        }

        public bool getLastTopState
        {
            set
            {
                WriteSettings("IsTopMast", value.ToString());
            }
            get
            {
                return ReadBoolResult("IsTopMast", true);
            }
        }

        public bool getLastBleConnect
        {
            set
            {
                WriteSettings("IsUseBle", value.ToString());
            }
            get
            {
                return ReadBoolResult("IsUseBle", false);
            }
        }
        
        public string ComPort
        {
            set
            {
                if (value == null)
                {
                    value = "COM1";
                }
                WriteSettings("ComPort", value);
            }
            get
            {
                string strValue = ReadSettings("ComPort");
                // Only COM followed by a number from 1 to 255 is returned. For example, COM7 is
                // kept, while COM0 fails the range check, COM or COMx throws in the caught parse,
                // and an empty element fails StartsWith, so each of these gives COM1.
                if (strValue.StartsWith("COM"))
                {
                    try
                    {
                        int x = int.Parse(strValue.Substring(3, strValue.Length - 3));
                        if (x >= 1 && x <= 255)
                        {
                            return strValue;
                        }
                    }
                    catch
                    {
                    }
                }
                return "COM1";
            }
        }

        public string BleMessage
        {
            set
            {
                WriteSettings("BleMessage", value);
            }
            get
            {
                string result = ReadSettings("BleMessage");
                if (result == null)
                    return "";
                return result;
            }
        }

        /// <summary>
        /// An empty element falls back to the built-in default address instead of being returned.
        /// </summary>
        public string IPAddr
        {
            set
            {
                WriteSettings("IPAddr", value);
            }
            get
            {
                string result = ReadSettings("IPAddr");
                if (result != strDefault)
                    return result;
                return "192.168.4.1";
            }
        }

        public bool SaveLog
        {
            set
            {
                WriteSettings("SaveLog", value.ToString());
            }
            get
            {
                return ReadBoolResult("SaveLog", true);
            }
        }

        public Int32 MoveRate
        {
            set
            {
                WriteSettings("MoveRate", value.ToString());
            }
            get
            {
                string result = ReadSettings("MoveRate");
                // Parsing here and below, but for GuidingRate, uses the current culture, the same as
                // ToString in the setters, so a file moved between locales with different decimal
                // separators falls back to the default.
                Int32 value = 5;
                if (result != strDefault)
                {
                    try
                    {
                        value = Int32.Parse(result);
                    }
                    catch
                    {

                    }
                }
                return value;
            }
        }

        public Double GuidingRate
        {
            set
            {
                WriteSettings("GuidingRate", value.ToString(CultureInfo.InvariantCulture));
            }
            get
            {
                // Written with a dot, as in the default file, whatever the culture.
                string result = ReadSettings("GuidingRate");
                Double value = 0.5;
                if (result != strDefault)
                {
                    try
                    {
                        value = Double.Parse(result, CultureInfo.InvariantCulture);
                    }
                    catch
                    {

                    }
                }
                return value;
            }
        }

        /// <summary>
        /// Three states share one element: ML_TRUE and ML_FALSE are written as True and False, and
        /// ML_NONE as an empty element.
        /// </summary>
        public Common.ML_BOOL DST
        {
            set
            {
                string strValue = "";
                if (value == Common.ML_BOOL.ML_TRUE)
                    strValue = bool.TrueString;
                else if (value == Common.ML_BOOL.ML_FALSE)
                    strValue = bool.FalseString;
                else
                    strValue = "";
                WriteSettings("DST", strValue);
            }
            get
            {
                string result = ReadSettings("DST");
                // Boolean.TryParse ignores case and surrounding white space, so true or FALSE
                // still read back; anything else gives ML_NONE.
                if (result != strDefault)
                {
                    bool b = false;
                    if (Boolean.TryParse(result, out b))
                    {
                        if (b)
                            return Common.ML_BOOL.ML_TRUE;
                        else
                            return Common.ML_BOOL.ML_FALSE;
                    }
                    else
                    {
                        return Common.ML_BOOL.ML_NONE;
                    }
                }
                else
                {
                    return Common.ML_BOOL.ML_NONE;
                }
            }
        }

        public bool ShowAdvanced
        {
            set
            {
                WriteSettings("ShowAdvanced", value.ToString());
            }
            get
            {
                return ReadBoolResult("ShowAdvanced", false);
            }
        }

        public bool ShowMinimize
        {
            set
            {
                WriteSettings("ShowMinimize", value.ToString());
            }
            get
            {
                return ReadBoolResult("ShowMinimize", false);
            }
        }

        public Size Size_Default
        {
            set
            {
                // Stored as width and height joined by a comma, for example 800,600.
                string strValue = value.Width.ToString() + "," + value.Height.ToString();
                WriteSettings("Size_Default", strValue);
            }
            get
            {
                string result = ReadSettings("Size_Default");
                return ParseSize(result);
            }
        }

        /// <summary>
        /// Shared by the three Size properties. Empty or malformed text gives a zero Size or a
        /// partial result: 800 sets Width to 800, then split[1] throws and is caught, so Height
        /// stays 0. Any parts after the second are ignored.
        /// </summary>
        private Size ParseSize(string strValue)
        {
            Size result = new Size();
            if (strValue != strDefault)
            {
                try
                {
                    string[] split = strValue.Split(new Char[] { ',' });
                    result.Width = Int32.Parse(split[0]);
                    result.Height = Int32.Parse(split[1]);
                }
                catch
                {
                }
            }
            return result;
        }

        public Size Size_ShowAdvanced
        {
            set
            {
                string strValue = value.Width.ToString() + "," + value.Height.ToString();
                WriteSettings("Size_ShowAdvanced", strValue);
            }
            get
            {
                string result = ReadSettings("Size_ShowAdvanced");
                return ParseSize(result);
            }
        }

        public Size Size_ShowMinimize
        {
            set
            {
                string strValue = value.Width.ToString() + "," + value.Height.ToString();
                WriteSettings("Size_ShowMinimize", strValue);
            }
            get
            {
                string result = ReadSettings("Size_ShowMinimize");
                return ParseSize(result);
            }
        }

        public float Size_Scale
        {
            set
            {
                WriteSettings("Size_Scale", value.ToString());
            }
            get
            {
                // Returns 1 when the element is empty or is not a number in the current culture.
                string result = ReadSettings("Size_Scale");
                float value = 1.0f;
                if (result != strDefault)
                {
                    try
                    {
                        value = Single.Parse(result);
                    }
                    catch
                    {

                    }
                }
                return value;
            }
        }

        public Double Site_Elevation
        {
            set
            {
                WriteSettings("Site_Elevation", value.ToString());
            }
            get
            {
                // Returns 0 when the element is empty or unreadable, so a lost elevation cannot be
                // told apart from a stored 0.
                string result = ReadSettings("Site_Elevation");
                Double value = 0.0;
                if (result != strDefault)
                {
                    try
                    {
                        value = Double.Parse(result);
                    }
                    catch
                    {

                    }
                }
                return value;
            }
        }

        /// <summary>
        /// Accepts only the exact texts True and False; any other spelling returns bDefault. For
        /// example, the default file's lowercase true for SaveLog is not accepted, so SaveLog reads
        /// as its default true until a setter rewrites it as True.
        /// </summary>
        private bool ReadBoolResult(string strKey, bool bDefault)
        {
            string result = ReadSettings(strKey);
            bool bResult = bDefault;
            if (result != strDefault)
            {
                if (result == "True" || result == "False")
                {
                    bResult = Boolean.Parse(result);
                }
            }
            return bResult;
        }

        /// <summary>
        /// Loads and parses the whole file on every call and returns the inner text of the first
        /// root child whose name matches the key exactly. Any absence or error gives an empty
        /// string, never null.
        /// </summary>
        private string ReadSettings(string strKey)
        {
            // Readers and writers both take this lock, so a read cannot see a save from another
            // thread of this process midway; other processes are not excluded.
            lock (fileLock)
            try
            {
                if (!File.Exists(strXmlFileName))
                {
                    return "";
                }
                XmlDocument xmlDocument = new XmlDocument();
                xmlDocument.Load(strXmlFileName);
                XmlNode xmlNode = xmlDocument.SelectSingleNode(strNode);
                if (xmlNode == null)
                {
                    return "";
                }

                foreach (XmlNode elem in xmlNode.ChildNodes)
                {
                    if (elem.Name == strKey)
                    {
                        return elem.InnerText;
                    }
                }
                return "";
            }
            catch
            {
                // A file that can't be read now (locked, half written) is left as it is.
                return "";
            }
        }

        /// <summary>
        /// Read-modify-write of the whole file: the first element with the key gets the new text,
        /// otherwise a new element is appended at the end of the root, and then the full document
        /// is saved back.
        /// </summary>
        private void WriteSettings(string strKey, string strValue)
        {
            lock (fileLock)
            try
            {
                // A missing file is first written from the default template, so the value lands in
                // a file that also holds all the default keys.
                if (!File.Exists(strXmlFileName))
                {
                    WriteDefaultXml();
                }
                XmlDocument xmlDocument = new XmlDocument();
                xmlDocument.Load(strXmlFileName);
                XmlNode xmlNode = xmlDocument.SelectSingleNode(strNode);
                // If the root node is missing, this throws and the catch leaves the file as it is;
                // the value being written is then lost.
                XmlNodeList xmlList = xmlNode.ChildNodes;
                bool bFound = false;
                foreach (XmlNode elem in xmlList)
                {
                    if (elem.Name == strKey)
                    {
                        elem.InnerText = strValue;
                        bFound = true;
                        break;
                    }
                }
                if (!bFound)
                {
                    XmlElement xmlNode1 = xmlDocument.CreateElement(strKey);
                    xmlNode1.InnerText = strValue;
                    xmlNode.AppendChild((XmlNode)xmlNode1);
                }
                // Save rewrites every setting, so the lock is what keeps two threads' updates from
                // overwriting each other.
                xmlDocument.Save(strXmlFileName);
            }
            catch (XmlException)
            {
                // A file that is not XML at all is written anew with the defaults.
                WriteDefaultXml();
            }
            catch
            {
                // A file that can't be saved now (locked by another save) is left as it is; only
                // this value is not written.
            }
        }

        /// <summary>
        /// Creates the folder if needed and overwrites any existing file with the fixed template.
        /// The template covers only some keys; others, such as RA, Dec or DST, are appended when
        /// first set.
        /// </summary>
        private void WriteDefaultXml()
        {
            FileInfo fileInfo = new FileInfo(strXmlFileName);
            string strDir = fileInfo.DirectoryName;
            if (!Directory.Exists(strDir))
            {
                Directory.CreateDirectory(strDir);
            }
            // A StreamWriter given only a path writes UTF-8, matching the declaration in the
            // template.
            StreamWriter sw = new StreamWriter(strXmlFileName);
            string strWrite = "<?xml version=\"1.0\" encoding=\"utf-8\"?>\n" +
                             "<TorlaRio>\n" +
                             "<ComPort>COM1</ComPort>\n" +
                             "<SaveLog>true</SaveLog>\n" +
                             "<MoveRate>5</MoveRate>\n" +
                             "<GuidingRate>0.5</GuidingRate>\n" +
                             "<ShowAdvanced>false</ShowAdvanced>\n" +
                             "<ShowMinimize>false</ShowMinimize>\n" +
                             "<Size_Scale>1</Size_Scale>\n" +
                             "<IsUseSerialPort>True</IsUseSerialPort>\n" +
                             "<IPAddr>192.168.4.1</IPAddr>\n" +
                             "<Site_Elevation>0.0</Site_Elevation>\n" +
                             "</TorlaRio>";
            sw.Write(strWrite);
            sw.Close();
        }

        /// <summary>
        /// Treats the file as valid only if it starts with the exact UTF-8 XML declaration and ends
        /// with the closing root tag, so a trailing line break after that tag also causes the
        /// defaults to be written.
        /// </summary>
        private void CheckXml()
        {
            //format check
            StreamReader sr = new StreamReader(strXmlFileName);
            string strXml = sr.ReadToEnd();
            if (!strXml.StartsWith("<?xml version=\"1.0\" encoding=\"utf-8\"?>") || !strXml.EndsWith("</TorlaRio>"))
            {
                WriteDefaultXml();
            }
            sr.Close();
        }
    }
}
