/*
 * Reports whether a newer build of this application is published by downloading a JSON version
 * list, picking the entry whose GUID matches this one, and comparing that entry's version with the
 * running assembly's version.
 */
using Newtonsoft.Json;
using System;
using System.Net;
using System.Reflection;

namespace ASCOM.LORMELOR.APP.Classes
{
    class Update
    {
        private static readonly string GUID = "a9bcad3d-5fcd-401f-aaa7-5796763c5024";
        private bool _NewVersion;

        public bool NewVersion
        {
            get
            {
                try
                {
                    string version = "";
                    string url = "https://updates.example/3/version.json";

                    using (var client = new WebClient())
                    {
                        dynamic json = JsonConvert.DeserializeObject(client.DownloadString(url));
                        // Later matching entries overwrite earlier ones, so if the GUID is listed
                        // twice the last version wins.
                        foreach (var assembly in json.assemblies)
                        {
                            if (assembly.GUID == GUID)
                            {
                                version = assembly.Version;
                            }
                        }
                    }

                    // If no entry matched, version is still empty and the Version constructor
                    // throws; the catch then reports false, and download or parse errors end the
                    // same way.
                    Version v = new Version(version);

                    _NewVersion = v.CompareTo(Assembly.GetExecutingAssembly().GetName().Version) == 1;
                }
                catch (Exception)
                {
                    _NewVersion = false;
                }

                return _NewVersion;
            }
        }
    }
}
