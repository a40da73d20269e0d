/*
 * Declares one operation that turns text into a signed signature string.
 */
namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface ICryptoService
    {
        string CreateSignedSignature(string text);
    }
}
