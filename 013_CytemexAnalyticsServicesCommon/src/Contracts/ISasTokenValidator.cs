using Cytemex.Analytics.Services.Common.Enums;

namespace Cytemex.Analytics.Services.Common.Contracts
{
	/// <summary>
	/// Interface for SAS token validator.
	/// </summary>
	public interface ISasTokenValidator
    {
		/// <summary>
		/// Check if the SAS token is expired or not
		/// </summary>
		/// <param name="sasToken">Sas token to be check for expiration</param>
		/// <param name="sasTokenType">Type of the sas <see cref="SasTokenType"/>token(ex: blog storage/event hub) </param>
		/// <returns>isExpired </returns>
		bool HasSasTokenExpired(string sasToken, SasTokenType sasTokenType);

		/// <summary>
		/// Validate the sas token not null, not empty, not expired 
		/// </summary>
		/// <param name="sasToken">Sas token to be check for validation</param>
		/// <returns>Boolean indicating valid token </returns>
		bool IsSasTokenValid(string sasToken);
	}
}
