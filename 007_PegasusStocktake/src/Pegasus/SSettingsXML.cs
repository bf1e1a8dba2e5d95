/*
 * Keeps the program's settings as an in-memory name-to-value dictionary. The dictionary is loaded
 * from Settings.xml in the folder named by the DataPath registry setting and written back whole.
 * LoadFile must run before GetSetting, UpdateSetting or RemoveSetting, since those use the
 * dictionary without checking it. SaveFile first copies any existing file to Settings.Backup.xml,
 * empties the root element, then writes one Setting element per entry. Each element has a name
 * attribute and the value as its text.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Xml;

namespace Pegasus
{
    namespace Stocktake
    {
        internal static class SSettingsXML
        {
            /// <summary>
            /// Null until LoadFile runs.
            /// </summary>
            private static Dictionary<string, string> settings;

            public static void LoadFile()
            {
                // Reloading clears the dictionary, so changes that were made in memory but not
                // saved are lost.
                if (settings != null)
                    settings.Clear();
                else
                    settings = new Dictionary<string, string>();
                
                // If the file does not exist, the dictionary is left empty.
                if (File.Exists(Path.Combine(SUtilities.GetStocktakeRegistrySetting("DataPath"), "Settings.xml")))
                {
                    var doc = new XmlDocument();
                    doc.Load(Path.Combine(SUtilities.GetStocktakeRegistrySetting("DataPath"), "Settings.xml"));
                    XmlNodeList settingList = doc.SelectNodes("/Settings/Setting");
                    if (settingList == null) return;
                    foreach (XmlNode node in settingList)
                    {
                        // Each Setting element needs a name attribute. A repeated name makes Add
                        // throw, which stops the load with only the earlier entries kept.
                        settings.Add(node.Attributes["name"].Value, node.InnerText);
                    }
                }
            }

            public static string GetSetting(string settingName)
            {
                var result = string.Empty;

                // TryGetValue sets result to null when the name is absent, so a missing setting
                // returns null rather than the empty string.
                settings.TryGetValue(settingName, out result);
                return result;
            }

            public static void UpdateSetting(string settingName, string settingValue)
            {
                string oldSetting;
                // Replaces the value for an existing name, or adds the name when it is new.
                if (settings.TryGetValue(settingName, out oldSetting))
                    settings[settingName] = settingValue;
                else
                    settings.Add(settingName, settingValue);
            }

            public static void RemoveSetting(string settingName)
            {
                string oldSetting;
                // A name that is not present is ignored.
                if (settings.TryGetValue(settingName, out oldSetting))
                    settings.Remove(settingName);
            }

            /// <summary>
            /// This method will rewrite the entire XML file with the contents of the current settings list.
            /// </summary>
            public static void SaveFile()
            {
                var doc = new XmlDocument();

                try
                {
                    // The existing file is loaded and saved as the backup before anything is
                    // changed, so the backup holds the last written settings.
                    if (File.Exists(Path.Combine(SUtilities.GetStocktakeRegistrySetting("DataPath"), "Settings.xml")))
                    {
                        doc.Load(Path.Combine(SUtilities.GetStocktakeRegistrySetting("DataPath"), "Settings.xml"));
                        doc.Save(Path.Combine(SUtilities.GetStocktakeRegistrySetting("DataPath"), "Settings.Backup.xml"));
                        XmlNode rootNode = doc.SelectSingleNode("/Settings");
                        // RemoveAll drops the root's child elements and its attributes, so the
                        // file ends up holding only the current dictionary.
                        rootNode.RemoveAll();
                    }
                    else
                    {
                        doc.AppendChild(doc.CreateElement("Settings"));
                    }

                    foreach (string key in settings.Keys)
                    {
                        // Elements are written in the dictionary's enumeration order.
                        var node = MakeXMLNode(doc, "Setting", settings[key]);
                        var rootNode = doc.SelectSingleNode("/Settings");
                        node.Attributes.Append(MakeXMLAttribute(doc, "name", key));
                        rootNode.AppendChild(node);
                    }

                    doc.Save(Path.Combine(SUtilities.GetStocktakeRegistrySetting("DataPath"), "Settings.xml"));
                }
                catch (Exception ex)
                {
                    // The message shows the data folder on its own line, followed by the exception
                    // text.
                    var msg = $"Unable to write settings file at \n{SUtilities.GetStocktakeRegistrySetting("DataPath")}\n" +
                              string.Format("\nError: {0}", ex.Message);

                    // The settings stay in memory, so the program goes on with them and a later save
                    // can write them.
                    SStandardDialogs.MessageBoxOKOnly("Error while writing settings file.", msg);
                }
            }

            // The supplied document, name and value are used to create a new XML Attribute within the given document.
            private static XmlAttribute MakeXMLAttribute(XmlDocument doc, string name, string value)
            {
                var attr = doc.CreateAttribute(name);
                attr.Value = value;
                return attr;
            }

            // The supplied document, name and content are used to create a new node within the document.
            private static XmlNode MakeXMLNode(XmlDocument doc, string name, string content)
            {
                var node = doc.CreateNode(XmlNodeType.Element, name, string.Empty);
                // An empty value gives an element with no text, such as a self-closed Setting. Its
                // InnerText reads back as an empty string.
                if (content != string.Empty)
                    node.InnerText = content;

                return node;
            }

        }
    }
}
