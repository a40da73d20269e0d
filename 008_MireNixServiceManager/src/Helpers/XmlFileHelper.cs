/*
 * Writes values into an XML settings file: each method loads the document, selects nodes by an
 * XPath built from the target's ConfigurationObjectPath, sets their inner text, and saves the file
 * once at the end. A missing file raises InvalidOperationException before loading.
 */
using MireNix.ServiceManager.Configuration;
using System.Xml;
using System.Reflection;

namespace MireNix.ServiceManager.Helpers
{
    public class XmlFileHelper : IXmlFileHelper
    {
        public void MapObjectToXmlInnerText<T>(ConfigurationManagementTarget configTarget, T newValueObject)
        {
            if (!File.Exists(configTarget.SettingsFilePath))
            {
                throw new InvalidOperationException("No xml file found at path " + configTarget.SettingsFilePath);
            }

            var xmlDoc = new XmlDocument();
            xmlDoc.Load(configTarget.SettingsFilePath);

            // Each public property name becomes a child element under the target path; for an
            // object with Port = 8080 and path /settings/host, the node /settings/host/Port gets
            // the text 8080.
            var updateTargets = GetStringUpdateTargets(newValueObject!);
            foreach (var updateTarget in updateTargets)
            {
                var xmlNode = xmlDoc.SelectSingleNode($"{configTarget.ConfigurationObjectPath}/{updateTarget.Key}");
                xmlNode!.InnerText = updateTarget.Value;
            }

            xmlDoc.Save(configTarget.SettingsFilePath);
        }

        public void SetXPathInnerText(ConfigurationManagementTarget configTarget, string newValue)
        {
            if (!File.Exists(configTarget.SettingsFilePath))
            {
                throw new InvalidOperationException("No xml file found at path " + configTarget.SettingsFilePath);
            }

            var xmlDoc = new XmlDocument();
            xmlDoc.Load(configTarget.SettingsFilePath);

            // Here the path itself must address the node, and only the first matching node is
            // changed.
            var xmlNode = xmlDoc.SelectSingleNode($"{configTarget.ConfigurationObjectPath}");
            xmlNode!.InnerText = newValue;
            xmlDoc.Save(configTarget.SettingsFilePath);
        }

        private Dictionary<string, string> GetStringUpdateTargets(object targetObj)
        {
            // A null object yields no targets, so MapObjectToXmlInnerText saves the document
            // without changes.
            if (targetObj == null)
            {
                return new Dictionary<string, string>();
            }

            var properties = targetObj.GetType().GetProperties(BindingFlags.Instance | BindingFlags.Public);

            var updatedTargets = new Dictionary<string, string>();
            foreach (var prop in properties)
            {
                // Each value is stored as its ToString text, keyed by the property's name.
                var value = prop.GetValue(targetObj)!.ToString();
                updatedTargets.Add(prop.Name, value!);
            }
            return updatedTargets;
        }
    }
}
