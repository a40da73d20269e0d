/*
 * Edits a JSON settings file in place: each method loads the whole file, finds a token with
 * SelectToken using the target's ConfigurationObjectPath, changes it, and writes the file back. A
 * missing file raises InvalidOperationException before anything is read.
 */
using MireNix.ServiceManager.Configuration;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json.Linq;

namespace MireNix.ServiceManager.Helpers
{
    public class JsonFileHelper : IJsonFileHelper
    {
        private readonly ILogger<JsonFileHelper> logger;

        public JsonFileHelper(ILoggerFactory loggerFactory)
        {
            logger = loggerFactory.CreateLogger<JsonFileHelper>();
        }

        /// <summary>
        /// Clears the array at the path, then appends each new value once; a value already appended
        /// earlier from newValues is skipped, so [a, b, a] becomes [a, b]. The file is rewritten
        /// only when at least one value was appended.
        /// </summary>
        public void ReplaceJsonArray(ConfigurationManagementTarget jsonTargets, params string[] newValues)
        {
            var isArrayChanged = false;
            if (!File.Exists(jsonTargets.SettingsFilePath))
            {
                throw new InvalidOperationException("No json file found at path " + jsonTargets.SettingsFilePath);
            }

            var fileContents = File.ReadAllText(jsonTargets.SettingsFilePath);

            var jsonObj = JObject.Parse(fileContents);
            var jArrayToken = (JArray?)jsonObj.SelectToken(jsonTargets.ConfigurationObjectPath);
            jArrayToken.RemoveAll();
            foreach (var newValue in newValues)
            {
                var containsToken = jArrayToken.Any(token => token.Value<string>() == newValue);
                if (!containsToken)
                {
                    isArrayChanged = true;
                    jArrayToken.Add(newValue);
                }
            }

            if (isArrayChanged)
            {
                File.WriteAllText(jsonTargets.SettingsFilePath, jsonObj.ToString());
            }
        }

        public void ReplaceJsonObject(ConfigurationManagementTarget jsonTargets, object newValue)
        {
            if (!File.Exists(jsonTargets.SettingsFilePath))
            {
                throw new InvalidOperationException("No json file found at path " + jsonTargets.SettingsFilePath);
            }

            var fileContents = File.ReadAllText(jsonTargets.SettingsFilePath);
            var jsonObj = JObject.Parse(fileContents);
            // The token at the path is swapped for newValue serialized to a JObject, and the file
            // is always rewritten afterwards.
            jsonObj.SelectToken(jsonTargets.ConfigurationObjectPath)!.Replace(JObject.FromObject(newValue));

            File.WriteAllText(jsonTargets.SettingsFilePath, jsonObj.ToString());
        }
    }
}
