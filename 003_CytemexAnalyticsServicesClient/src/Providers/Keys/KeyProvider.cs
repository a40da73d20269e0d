/*
 * Makes sure exactly one RSA signing key pair is kept in storage under "SigningKey" and returns
 * it. A process-wide semaphore lets only one EnsureKeys call run at a time within the process.
 * Random delays between reads and writes spread apart writers that the semaphore does not cover.
 * If a key is already stored, it is read; otherwise a new pair is generated, written and read
 * back, and the method then waits until repeated reads agree before trusting the stored value.
 */
using System;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using Cytemex.Analytics.Services.Client.Extensions;
using Cytemex.Analytics.Services.Client.Validators;
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.Keys;
using Cytemex.Analytics.Services.Common.Models;

namespace Cytemex.Analytics.Services.Client.Providers.Keys
{
    public class KeyProvider : IKeyProvider
    {
        public const int KeySize = 2048;

        /// <summary>
        /// The semaphore is static, so all KeyProvider instances in the process share one lock and
        /// cannot run the check-and-write sequence at the same time.
        /// </summary>
        private static readonly SemaphoreSlim EnsureKeysLock = new SemaphoreSlim(1);

        private readonly IStorageProvider storageProvider;
        private readonly IRandomNumberProvider randomNumberProvider;
        private ILogger<KeyProvider> logger;

        /// <summary>
        /// Every delay is a random number of milliseconds between these two bounds, 500 and 5000.
        /// </summary>
        private readonly int readDelayMinMilliseconds = 500;

        private readonly int readDelayMaxMilliseconds = 5000;

        public KeyProvider(IStorageProvider storageProvider, IRandomNumberProvider randomNumberProvider, ILoggerFactory loggerFactory)
        {
            Guard.ArgumentNotNull(nameof(storageProvider), storageProvider);
            Guard.ArgumentNotNull(nameof(randomNumberProvider), randomNumberProvider);
            Guard.ArgumentNotNull(nameof(loggerFactory), loggerFactory);

            this.storageProvider = storageProvider;
            this.randomNumberProvider = randomNumberProvider;
            this.logger = loggerFactory.CreateLogger<KeyProvider>();
        }

        public async Task<NASKey> EnsureKeys()
        {
            try
            {
                this.logger.LogInformation("Waiting for key ensure lock");
                // The wait sits inside the try block, and the finally block releases the semaphore
                // on every exit path, including the early returns and exceptions.
                await EnsureKeysLock.WaitAsync().ConfigureAwait(continueOnCapturedContext: false);
                
                this.logger.LogInformation("Ensuring keys");

                // Wait a random amount of time
                await this.WaitMilliseconds().ConfigureAwait(continueOnCapturedContext: false);

                this.logger.LogInformation("Checking for existing keys");
                // A stored non-blank value always wins over generating new keys, and it is
                // returned as the deserialized NASKey.
                var keyString = this.storageProvider.GetValue("SigningKey");
                if (!string.IsNullOrWhiteSpace(keyString))
                {
                    this.logger.LogInformation("Found existing keys");
                    return JsonConvert.DeserializeObject<NASKey>(keyString);
                }

                this.logger.LogInformation("Creating new keys");
                var keys = this.CreateKeys();

                this.logger.LogInformation("Waiting");
                // Generating the keys takes time, so the method waits and checks storage again
                // before writing in case another writer stored keys in the meantime.
                await this.WaitMilliseconds().ConfigureAwait(continueOnCapturedContext: false);

                keyString = this.storageProvider.GetValue("SigningKey");
                this.logger.LogInformation("Second check for existing keys");
                if (!string.IsNullOrWhiteSpace(keyString))
                {
                    this.logger.LogInformation("Found existing keys");
                    return JsonConvert.DeserializeObject<NASKey>(keyString);
                }

                // After the write, the value is read back. If it matches the serialized keys, this
                // writer's keys are the stored ones and are returned.
                this.logger.LogInformation("Trying to write keys");

                // Serialize keys
                var serialized = JsonConvert.SerializeObject(keys);

                // Attempt to write
                this.storageProvider.SetValue(
                    "SigningKey",
                    serialized);

                // Read what we wrote
                var latestKeys = this.storageProvider.GetValue("SigningKey");

                this.logger.LogInformation("Reading written keys");
                if (latestKeys.Equals(serialized))
                {
                    this.logger.LogInformation("Key Committed");
                    return keys;
                }

                string currentKeys = latestKeys;
                // A mismatch means another writer's value replaced this one, so storage is read
                // again after each random delay until two reads in a row agree.
                do
                {
                    latestKeys = currentKeys;
                    this.logger.LogInformation("Waiting for stable read of keys");
                    await this.WaitMilliseconds().ConfigureAwait(continueOnCapturedContext: false);

                    // Read keys
                    currentKeys = this.storageProvider.GetValue("SigningKey");
                }
                // The loop also ends when either read is blank, and the earlier of the two reads
                // is then deserialized.
                while (
                    !string.IsNullOrWhiteSpace(latestKeys) &&
                    !string.IsNullOrWhiteSpace(currentKeys) &&
                    !latestKeys.Equals(currentKeys));

                this.logger.LogInformation("Key found");

                // Deserialize keys
                return JsonConvert.DeserializeObject<NASKey>(latestKeys);
            }
            finally
            {
                this.logger.LogInformation("Releasing key ensure lock");
                EnsureKeysLock.Release();
            }
        }

        private NASKey CreateKeys()
        {
            // A 2048-bit pair is generated, and its public-only and full private XML forms are
            // passed to NASKey with the public key first.
            var rsa = new RSACryptoServiceProvider(KeySize);
            var publicKey = rsa.ToNasXmlString(false); //public
            var privateKey = rsa.ToNasXmlString(true); // includes private values

            return new NASKey(publicKey, privateKey);
        }

        private async Task WaitMilliseconds()
        {
            // The random delay comes from the injected number provider, which requires the minimum
            // to be strictly less than the maximum, as 500 and 5000 are.
            await Task.Delay(TimeSpan.FromMilliseconds(this.randomNumberProvider.GenerateRandomNumber(this.readDelayMinMilliseconds, this.readDelayMaxMilliseconds))).ConfigureAwait(continueOnCapturedContext: false);
        }
    }
}
