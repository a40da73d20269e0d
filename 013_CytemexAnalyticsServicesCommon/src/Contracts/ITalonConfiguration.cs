using Cytemex.Analytics.Services.Common.Models;

namespace Cytemex.Analytics.Services.Common.Contracts
{
	/// <summary>
	/// Interface for Talon client configuration.
	/// </summary>
	public interface ITalonConfiguration
	{
		/// <summary>
		/// Settings used to build Talon SDK.
		/// </summary>
		SdkSettings SdkSettings { get; set; }

		/// <summary>
		/// Settings used to create Talon client.
		/// </summary>
		ClientSettings ClientSettings { get; set; }
	}
}
