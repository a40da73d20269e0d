/*
 * Turns text into protected Base64 and back. Encrypt encodes the string as UTF-8, protects the
 * bytes with ProtectedData and Base64-encodes the result. Decrypt reverses each step in the
 * opposite order. Both methods share the same static scope, entropy and encoding, so a value
 * round-trips only when these match.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using Microsoft.Extensions.Logging;
using Cytemex.Analytics.Services.Client.Validators;
using Cytemex.Analytics.Services.Common.Contracts;

namespace Cytemex.Analytics.Services.Client.Services
{
    public class EventDataEncryptionService : IEventDataEncryptionService
    {
        /// <summary>
        /// CurrentUser scope ties the protected bytes to the Windows user account, so output
        /// produced under one account cannot be unprotected under another.
        /// </summary>
        private const System.Security.Cryptography.DataProtectionScope Scope = System.Security.Cryptography.DataProtectionScope.CurrentUser;
        /// <summary>
        /// Passed as the optional entropy to both Protect and Unprotect; Decrypt works only while
        /// this is the same value that Encrypt used.
        /// </summary>
        private static readonly byte[] Entropy = null;
        private static readonly System.Text.Encoding Encoding = System.Text.Encoding.UTF8;
        private readonly Microsoft.Extensions.Logging.ILogger<EventDataEncryptionService> logger;

        public EventDataEncryptionService(ILoggerFactory loggerFactory)
        {
            this.logger = loggerFactory.CreateLogger<EventDataEncryptionService>();
        }

        public string Encrypt(string textToEncrypt)
        {
            this.logger.LogDebug("Encrypting text");
            Guard.ArgumentNotNullOrWhiteSpace(nameof(textToEncrypt), textToEncrypt);

            byte[] bytesToProtect = EventDataEncryptionService.Encoding.GetBytes(textToEncrypt);

            this.logger.LogDebug("Protecting bytes");
            string cypher = Convert.ToBase64String(System.Security.Cryptography.ProtectedData.Protect(bytesToProtect, EventDataEncryptionService.Entropy,
                        EventDataEncryptionService.Scope));

            this.logger.LogDebug("Successfully encrypted text");
            return cypher;
        }

        public string Decrypt(string textToDecrypt)
        {
            this.logger.LogDebug("Decrypting text");
            Guard.ArgumentNotNullOrWhiteSpace(nameof(textToDecrypt), textToDecrypt);

            // Input must be the Base64 form that Encrypt returns; other text makes
            // Convert.FromBase64String throw FormatException before any unprotecting.
            byte[] cypherBytes = Convert.FromBase64String(textToDecrypt);

            this.logger.LogDebug("Unprotecting bytes");

            byte[] unprotectedBytes = System.Security.Cryptography.ProtectedData.Unprotect(cypherBytes, EventDataEncryptionService.Entropy,
                EventDataEncryptionService.Scope);
            string textResult = EventDataEncryptionService.Encoding.GetString(unprotectedBytes);

            this.logger.LogDebug("Successfully decrypted text");
            return textResult;
        }
    }
}
