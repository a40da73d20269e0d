using MireNix.ServiceManager.Configuration;

namespace MireNix.ServiceManager.Helpers
{
    /// <summary>
    /// Interface for JSON configuration helper classes.
    /// </summary>
    public interface IJsonFileHelper
    {
        /// <summary>
        /// Replaces a JSON array in a JSON file using the specified new values.
        /// </summary>
        /// <param name="jsonTargets">Configuration with target replacement details for JSON values.</param>
        /// <param name="newValues">An array containing 1 element for each value in the new array to be inserted into JSON file.</param>
        void ReplaceJsonArray(ConfigurationManagementTarget jsonTargets, params string[] newValues);

        /// <summary>
        /// Replaces a JSON object in a JSON file using the specified new values.
        /// </summary>
        /// <param name="jsonTargets">Configuration with target details for JSON values to be replaced.</param>
        /// <param name="newValue">
        /// Object containing 1 element for each value in the new object to be inserted into JSON file.
        /// The object will be serialized to represent a JSON object to be inserted into the JSON file.
        /// </param>
        void ReplaceJsonObject(ConfigurationManagementTarget jsonTargets, object newValue);
    }
}
