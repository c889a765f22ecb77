/*
 * Keeps per-application key/value settings in an XML file under the user's roaming application
 * data folder, grouped into named sections inside appSettings. A constructor sets the file path
 * and runs an init step, which by default copies a central .aec file named in the registry over
 * the local file. If no file exists after that step, it writes an empty skeleton. Reads use a
 * cached XmlDocument. SaveSetting and DeleteSetting each load a fresh copy from disk, write it
 * back and clear the cache, so the next read sees their change.
 */
using System;
using System.IO;
using Microsoft.Win32;
using System.Xml;

namespace Telmevio.Configuration.Legacy
{
    public class Settings
    {
        /// <summary>
        /// Uses InitFromCentralPath as the init step, so a registry-configured central file can
        /// replace the local one at startup.
        /// </summary>
        public Settings(string appName)
        {
            _appName = appName;
            InitializeConfigFile(InitFromCentralPath);
        }

        /// <summary>
        /// The given action runs once the config path is known, before the skeleton check, so it
        /// may place or replace the file.
        /// </summary>
        public Settings(string appName, Action initAction)
        {
            _appName = appName;
            InitializeConfigFile(initAction);
        }

        private void InitializeConfigFile(Action initAction)
        {
            // For appName "Foo" the file becomes <ApplicationData>\Foo\Foo.config, and the folder
            // is created if it is missing.
            string appPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), _appName);
            if (!Directory.Exists(appPath))
                Directory.CreateDirectory(appPath);
            
            _configFileName = Path.Combine(appPath, _appName + ".config");

            // Running the action before the existence check means a file copied here is kept, and
            // the skeleton is written only when nothing exists yet.
            initAction.Invoke();

            if (!File.Exists(_configFileName)) {
                StreamWriter sw = new StreamWriter(File.Open(_configFileName, FileMode.Create));
                sw.WriteLine("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
                sw.WriteLine("<configuration>");
                sw.WriteLine("  <appSettings>");
                sw.WriteLine("  </appSettings>");
                sw.WriteLine("</configuration>");
                sw.Close();
            }


            InitSettings();
        }

        private void InitFromCentralPath()
        {
            // Any registry or file error is swallowed, so construction carries on with whatever
            // local file exists.
            try
            {
                string centralPath = "";
                // get the path from HKCU
                RegistryKey regkey = Registry.CurrentUser.OpenSubKey("SOFTWARE\\" + _appName);

                if (regkey == null)
                    // get the path from HKLM
                    regkey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\" + _appName);

                if (regkey != null)
                {
                    // A key without a CENTRALCONFIGFILE value gives "", and setup goes on with the
                    // local file.
                    centralPath = regkey.GetValue("CENTRALCONFIGFILE", "").ToString();
                    regkey.Close();
                }
                if (!string.IsNullOrWhiteSpace(centralPath))
                {
                    // A folder path such as \\srv\cfg becomes \\srv\cfg\Foo.aec, while a path
                    // already ending in .AEC is kept as is because the check ignores case.
                    if (!centralPath.EndsWith(".aec", StringComparison.InvariantCultureIgnoreCase))
                        centralPath = Path.Combine(centralPath, $"{_appName}.aec");

                    // The copy overwrites the local file, and a missing central file leaves the
                    // local one untouched.
                    if (File.Exists(centralPath))
                        File.Copy(centralPath, _configFileName, true);
                }
            }
            catch (Exception)
            {
            }
        }

        public void InitSettings()
        {
        }

        public string GetSetting(string key, string config = "General")
        {
            // The document is loaded once and cached. Save and delete reset the cache to null, so
            // the next read reloads the file from disk; a load that fails caches nothing.
            if (_xml == null)
            {
                var loaded = new XmlDocument();
                loaded.Load(_configFileName);
                _xml = loaded;
            }
            // A null or blank section name falls back to "General", the same rule SaveSetting and
            // DeleteSetting apply.
            if (string.IsNullOrWhiteSpace(config))
                config = "General";
            // The section name goes into the XPath as a bare element name, while the key is quoted
            // by XPathLiteral.
            var node = _xml?.DocumentElement?.SelectSingleNode($"/configuration/appSettings/{config}/setting[@name={XPathLiteral(key)}]");
            return node != null ? (node.Attributes?.GetNamedItem("value").Value ?? string.Empty) : string.Empty;
        }

        public bool DeleteSetting(string key, string config = "General")
        {
            XmlDocument xml = new XmlDocument();
            if (string.IsNullOrWhiteSpace(config))
                config = "General";
            xml.Load(_configFileName);
            var node = xml.DocumentElement.SelectSingleNode($"/configuration/appSettings/{config}/setting[@name={XPathLiteral(key)}]");
            if (node == null)
                return false;
            // RemoveAll strips the element's attributes and children but leaves an empty setting
            // element in place. Its name attribute is gone, so later lookups of that key no longer
            // match it.
            node.RemoveAll();
            xml.Save(_configFileName);
            _xml = null;
            return true;
        }

        public void SaveSetting(string key, string value, string config = "General")
        {
            XmlDocument xml = new XmlDocument();
            if (string.IsNullOrWhiteSpace(config))
                config = "General";
            xml.Load(_configFileName);
            XmlElement elem = xml.DocumentElement.SelectSingleNode($"/configuration/appSettings/{config}/setting[@name={XPathLiteral(key)}]") as XmlElement;

            // For a new key, a setting element is built and then attached to its section, and any
            // missing appSettings or section element is created first.
            if (elem == null)
            {
                elem = xml.CreateElement("setting");
                elem.SetAttribute("name", key);
                elem.SetAttribute("value", value);
                var configElement = xml.DocumentElement.SelectSingleNode($"/configuration/appSettings/{config}");
                if (configElement == null)
                {
                    try
                    {
                        configElement = xml.DocumentElement.SelectSingleNode("/configuration");
                        if (configElement.SelectSingleNode("appSettings") == null)
                            configElement.AppendChild(xml.CreateElement("appSettings"));
                        configElement = xml.DocumentElement.SelectSingleNode("/configuration/appSettings");
                        configElement.AppendChild(xml.CreateElement(config));
                        configElement = xml.DocumentElement.SelectSingleNode($"/configuration/appSettings/{config}");
                    }
                    catch (Exception ex)
                    {
                        // Failures while building the missing elements are rethrown wrapped, with
                        // the file left unsaved.
                        throw new Exception("Could not set value", ex);
                    }
                }
                configElement.AppendChild(elem);
            }
            else
            {
                // For an existing key only its value attribute changes, so its position in the
                // file is kept.
                elem.Attributes.GetNamedItem("value").Value = value;
            }
            xml.Save(_configFileName);
            _xml = null;
        }

        /// <summary>
        /// Picks whichever quote the value lacks. When the value has both, it splits on double
        /// quotes: a"b'c becomes concat("a", '"', "b'c").
        /// </summary>
        private static string XPathLiteral(string value)
        {
            if (value == null)
                value = string.Empty;
            if (!value.Contains("\""))
                return "\"" + value + "\"";
            if (!value.Contains("'"))
                return "'" + value + "'";
            return "concat(\"" + value.Replace("\"", "\", '\"', \"") + "\")";
        }

        private string _appName;
        private string _configFileName;
        /// <summary>
        /// Null means the next GetSetting reloads the file from disk.
        /// </summary>
        private XmlDocument _xml = null;


    }
}
