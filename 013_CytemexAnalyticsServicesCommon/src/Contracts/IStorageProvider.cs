namespace Cytemex.Analytics.Services.Common.Contracts
{
	/// <summary>
	/// Interface for storage provider.
	/// </summary>
	public interface IStorageProvider
    {
		/// <summary>
		/// Set value for the specified key name.
		/// If the value already exists, it will be updated.
		/// </summary>
		/// <param name="keyName">Unique key name.</param>
		/// <param name="value">Value of the key</param>
		void SetValue(string keyName, string value);

		/// <summary>
		/// Retrieves the value for the key with the given name.
		/// </summary>
		/// <param name="keyName">Unique key name.</param>
		/// <returns>Value of the key if it exists; otherwise null.</returns>
		string GetValue(string keyName);

		/// <summary>
		/// Deletes the value for the key with the given name.
		/// </summary>
		/// <param name="keyName">Unique key name.</param>
		/// <returns>Returns <c>true</c> if value exists and it was successfully deleted; otherwise <c>false</c>.</returns>
		bool DeleteValue(string keyName);

		/// <summary>
		/// Deletes all the values managed by this SDK library.
		/// </summary>
		/// <returns>Returns <c>true</c> if all the values were successfully deleted; otherwise <c>false</c>.</returns>
		bool DeleteAll();
    }
}
