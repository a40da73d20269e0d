namespace FoxCentral.Infrastructure.Common.Wrappers
{
    /// <summary>
    /// Wrapper interface around system's <see cref="Microsoft.Win32.Registry"/>.
    /// </summary>
    public interface IRegistryWrapper
    {
        /// <summary>
        /// Deletes the registry key at the provided location.
        /// Returns <see langword="true"/> if successful.
        /// </summary>
        /// <param name="keyPath">The registry key path.</param>
        /// <returns>Whether it has been removed or not.</returns>
        public bool DeleteKeyValue(string keyPath);

        /// <summary>
        /// Deletes the value name registered for that key path.
        /// Returns <see langword="true"/> if successful.
        /// </summary>
        /// <param name="keyPath">The registry key path.</param>
        /// <param name="valueName">The value name under the key path.</param>
        /// <returns>Whether it has been removed or not.</returns>
        public bool DeleteKeyValue(string keyPath, string valueName);

        /// <summary>
        /// Deletes the registry key tree at the provided location.
        /// Returns <see langword="true"/> if successful.
        /// </summary>
        /// <param name="keyPath">The registry key path.</param>
        /// <returns>Whether it has been removed or not.</returns>
        public bool DeleteKeyTree(string keyPath);

        /// <summary>
        /// Retrieves a string value under for a value name registered for that key path.
        /// </summary>
        /// <param name="keyPath">The reigstry key path.</param>
        /// <param name="valueName">The value name under the key path.</param>
        /// <returns>String value under the value name.</returns>
        public string? GetStringKeyValue(string keyPath, string valueName);
        
        /// <summary>
        /// Sets the string value to a key under the registry key path.
        /// </summary>
        /// <param name="keyPath">The registry key path under which it is be added.</param>
        /// <param name="valueName">The registry name.</param>
        /// <param name="value">The value under it.</param>
        public void SetStringValue(string keyPath, string valueName, string value);

        /// <summary>
        /// Retrieves a boolean for value name registered for that key path.
        /// </summary>
        /// <param name="keyPath">The reigstry key path.</param>
        /// <param name="valueName">The value name under the key path.</param>
        /// <returns>Boolean value.</returns>
        public bool GetBoolKeyValue(string keyPath, string valueName);

        /// <summary>
        /// Sets the bool value to an int key under the registry key path.
        /// </summary>
        /// <param name="keyPath">The registry key path under which it is be added.</param>
        /// <param name="valueName">The registry name.</param>
        /// <param name="valueToSet">The bool value to convert to an int and set.</param>
        public void SetBoolValueToIntKey(string keyPath, string valueName, bool valueToSet);

        /// <summary>
        /// Retrieves an int for value name registered for that key path.
        /// </summary>
        /// <param name="keyPath">The reigstry key path.</param>
        /// <param name="valueName">The value name under the key path.</param>
        /// <returns>int value.</returns>
        public int GetIntKeyValue(string keyPath, string valueName);

        /// <summary>
        /// Sets the int value to a key under the registry key path.
        /// </summary>
        /// <param name="keyPath">The registry key path under which it is be added.</param>
        /// <param name="valueName">The registry name.</param>
        /// <param name="valueToSet">The int value to convert to an int and set.</param>
        public void SetIntValueToIntKey(string keyPath, string valueName, int valueToSet);
    }
}
