/*
 * In-memory IStorageProvider registered by AddDevelopmentAnalytics, keeping values in a
 * ConcurrentDictionary exposed through StorageKeys; nothing outlives the process, and every member
 * is virtual.
 */
using System;
using System.Collections.Concurrent;
using Cytemex.Analytics.Services.Common.Contracts;

namespace FoxCentral.Web.Analytics.Storage
{
    /// <inheritdoc />
    public class InMemoryStorageProvider : IStorageProvider
    {
        /// <inheritdoc />
        public InMemoryStorageProvider()
        {
            this.StorageKeys = new ConcurrentDictionary<string, string>();
        }

        /// <summary>
        /// Gets the in memory storage dictionary.
        /// </summary>
        public ConcurrentDictionary<string, string> StorageKeys { get; }

        /// <inheritdoc />
        public virtual string GetValue(string keyName)
        {
            // A null keyName throws ArgumentNullException from the dictionary; an unknown key
            // returns null.
            if (!this.StorageKeys.ContainsKey(keyName))
            {
                return null;
            }

            return this.StorageKeys[keyName];
        }

        /// <inheritdoc />
        public virtual bool DeleteValue(string keyName)
        {
            // Returns false for an absent key, or when TryRemove finds the key already removed by
            // another thread.
            return this.StorageKeys.ContainsKey(keyName) && this.StorageKeys.TryRemove(keyName, out _);
        }

        /// <inheritdoc />
        public virtual bool DeleteAll()
        {
            try
            {
                this.StorageKeys.Clear();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <inheritdoc />
        public virtual void SetValue(string keyName, string value)
        {
            // Adds or overwrites: SetValue("k","a") then SetValue("k","b") leaves "b". A null
            // value is stored as is.
            if (!this.StorageKeys.ContainsKey(keyName))
            {
                this.StorageKeys.TryAdd(keyName, value);
            }
            else
            {
                this.StorageKeys[keyName] = value;
            }
        }
    }
}
