/*
 * Persistent IStorageProvider for the analytics library that keeps each value in the Windows
 * registry, encrypted with ASP.NET Core Data Protection. Values are UTF-8 encoded, protected, then
 * Base64-encoded as registry strings, and GetValue reverses those steps. Every operation addresses
 * the one key built by GetRpaBaseRegistryKeyPath from RpaRegistryPathConfiguration, which throws
 * if the manufacturer or application name is missing.
 */
using System;
using System.Text;
using FoxCentral.Infrastructure.Common.Settings;
using FoxCentral.Infrastructure.Common.Wrappers;
using Microsoft.AspNetCore.DataProtection;
using Microsoft.Extensions.Logging;
using Cytemex.Analytics.Services.Common.Contracts;

namespace FoxCentral.Web.Analytics.Storage
{
    /// <inheritdoc />
    public class EncryptedStorageProvider : IStorageProvider
    {
        /// <summary>
        /// Fixed leading segments of every key path built by GetRpaBaseRegistryKeyPath.
        /// </summary>
        private const string Wow6432Node = @"Software\WOW6432Node";
        private readonly ILogger<EncryptedStorageProvider> logger;
        /// <summary>
        /// Created with a purpose string in the constructor; data protected under another purpose
        /// or key ring cannot be unprotected by this instance.
        /// </summary>
        private readonly IDataProtector protector;
        private readonly IRegistryWrapper registryWrapper;
        private readonly RpaRegistryPathConfiguration registryConfig;

        public EncryptedStorageProvider(
            IDataProtectionProvider dataProtectionProvider,
            RpaRegistryPathConfiguration registryConfig,
            IRegistryWrapper registryWrapper,
            ILoggerFactory loggerFactory)
        {
            dataProtectionProvider = dataProtectionProvider ?? throw new ArgumentNullException(nameof(dataProtectionProvider));
            this.registryConfig = registryConfig ?? throw new ArgumentNullException(nameof(registryConfig));
            this.registryWrapper = registryWrapper ?? throw new ArgumentNullException(nameof(registryWrapper));
            loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));

            // Create the protector with a purpose unique to this provider.
            this.protector = dataProtectionProvider.CreateProtector("EncryptedStorageProvider");
            this.logger = loggerFactory.CreateLogger<EncryptedStorageProvider>();
        }

        /// <inheritdoc />
        public bool DeleteAll()
        {
            var registryPath = this.GetRpaBaseRegistryKeyPath();
            // Deletes the whole Analytics key with all its values, so everything the library
            // stored is gone. It returns the wrapper's success flag after logging a failure.
            var result = this.registryWrapper.DeleteKeyTree(registryPath);

            if(result == false)
            {
                this.logger.LogWarning("Failed to delete key " + registryPath + " from encrypted registry storage.");
            }

            return result;
        }

        /// <inheritdoc />
        public bool DeleteValue(string keyName)
        {
            keyName = keyName ?? throw new ArgumentNullException(nameof(keyName));

            // Null and blank names are rejected separately: null gives ArgumentNullException, and
            // "" or "  " gives ArgumentException.
            if (string.IsNullOrWhiteSpace(keyName))
            {
                throw new ArgumentException("keyName cannot be empty", nameof(keyName));
            }

            // Uses the same base Analytics path as GetValue and SetValue.
            var result = this.registryWrapper.DeleteKeyValue(this.GetRpaBaseRegistryKeyPath(), keyName);

            if (result == false)
            {
                this.logger.LogWarning("Failed to delete key " + keyName + " from encrypted registry storage.");
            }

            return result;
        }

        /// <summary>
        /// Path example: Manufacturer "Maker" and AppName "App" give
        /// Software\WOW6432Node\Maker\App\Analytics. It is checked on every call, so a missing
        /// setting surfaces as InvalidOperationException from the first storage operation, not at
        /// construction.
        /// </summary>
        private string GetRpaBaseRegistryKeyPath()
        {
            if (string.IsNullOrWhiteSpace(this.registryConfig.Manufacturer))
            {
                throw new InvalidOperationException("registryConfig." + nameof(this.registryConfig.Manufacturer) + " was not defined.");
            }
            if (string.IsNullOrWhiteSpace(this.registryConfig.AppName))
            {
                throw new InvalidOperationException("registryConfig." + nameof(this.registryConfig.AppName) + " was not defined.");
            }

            return $@"{Wow6432Node}\{this.registryConfig.Manufacturer}\{this.registryConfig.AppName}\Analytics";
        }

        /// <inheritdoc />
        public string GetValue(string keyName)
        {
            keyName = keyName ?? throw new ArgumentNullException(nameof(keyName));

            if (string.IsNullOrWhiteSpace(keyName))
            {
                throw new ArgumentException("keyName cannot be empty", nameof(keyName));
            }

            var encrypted = this.registryWrapper.GetStringKeyValue(
                this.GetRpaBaseRegistryKeyPath(),
                keyName
            );

            // A missing value returns null without attempting decryption.
            if (encrypted == null)
            {
                return null;
            }

            // Unprotect throws CryptographicException if the data was protected under another
            // purpose or key. FromBase64String throws FormatException if the registry string is
            // not Base64.
            byte[] decrypted = this.protector.Unprotect(Convert.FromBase64String(encrypted));

            return Encoding.UTF8.GetString(decrypted);
        }

        /// <inheritdoc />
        public void SetValue(string keyName, string value)
        {
            keyName = keyName ?? throw new ArgumentNullException(nameof(keyName));

            if (string.IsNullOrWhiteSpace(keyName))
            {
                throw new ArgumentException("keyName cannot be empty", nameof(keyName));
            }

            // Null values are rejected; an empty string is accepted and reads back as an empty
            // string.
            value = value ?? throw new ArgumentNullException(nameof(value));

            // Example: "abc" becomes its 3 UTF-8 bytes, Protect turns them into a longer
            // ciphertext, and Base64 makes that storable as a registry string.
            byte[] encrypted = this.protector.Protect(Encoding.UTF8.GetBytes(value));

            this.registryWrapper.SetStringValue(
                this.GetRpaBaseRegistryKeyPath(),
                keyName,
                Convert.ToBase64String(encrypted)
            );
        }
    }
}
