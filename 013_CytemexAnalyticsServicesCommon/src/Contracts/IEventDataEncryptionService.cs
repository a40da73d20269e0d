/*
 * Declares a pair of string-to-string operations to encrypt and decrypt event data text.
 */
namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IEventDataEncryptionService
    {
        string Encrypt(string textToEncrypt);

        string Decrypt(string textToDecrypt);
    }
}
