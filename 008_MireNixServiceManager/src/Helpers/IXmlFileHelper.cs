using MireNix.ServiceManager.Configuration;

namespace MireNix.ServiceManager.Helpers
{
    /// <summary>
    /// Interface class used for XML file updates.
    /// </summary>
    public interface IXmlFileHelper
    {
        /// <summary>
        /// Maps properties from an object to XML so that the XPath nodes defined in the update targets will have their InnerText set with the
        /// object property that the XPath string matches, if it exists.
        /// </summary>
        /// <param name="configTarget">Settings on how to properly configure the XML file.</param>
        /// <param name="newValueObject">Object that will have its properties used to set the InnerText of XML nodes.</param>
        /// <typeparam name="T">Type of object to be passed as an argument.</typeparam>
        void MapObjectToXmlInnerText<T>(ConfigurationManagementTarget configTarget, T newValueObject);

        /// <summary>
        /// Sets the inner text for XML nodes as defined by the XML configuration section.
        /// </summary>
        /// <param name="configTarget">Settings on how to properly configure the XML file.</param>
        /// <param name="newValue">The value to set in the specified XML nodes.</param>
        void SetXPathInnerText(ConfigurationManagementTarget configTarget, string newValue);
    }
}
