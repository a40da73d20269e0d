using System.Threading.Tasks;

namespace Cytemex.Analytics.Services.Common.Keys
{
	/// <summary>
	/// Interface to manage and maintain service keys for event creation.
	/// </summary>
	public interface IKeyProvider
    {
		/// <summary>
		/// Ensure that the Debug keys are configured from configuration settings.
		/// Load keys from storage if they are available and update the necessary keys present in the setting.
		/// </summary>
		/// <returns>Collection of combined Keys for event creation.</returns>
		Task<Models.NASKey> EnsureKeys();
    }
}
