/*
 * ConfigureAuthSignatureSettings returns the settings type for a relative path.
 * GetAuthenticationSignature takes that type and turns it into a signature string.
 */
using Cytemex.Analytics.Services.Common.DTOs.ApiClient;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IAuthenticationSignatureProvider
    {
        string GetAuthenticationSignature(AuthenticationSignatureSettings authenticationSignatureSettings);
        AuthenticationSignatureSettings ConfigureAuthSignatureSettings(string relativePath);
    }
}
