// Stand-in for CredentialManagement.Credential (an entry of the Windows Credential Manager).
// Entries are kept in credentials.json in the folder named by the CREDENTIAL_STORE_DIR environment
// variable (default: <LocalApplicationData>/CredentialStore). The store holds nothing until Save is called.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.Json;

namespace CredentialManagement
{
    public class Credential : IDisposable
    {
        public const string StoreFolderVariable = "CREDENTIAL_STORE_DIR";

        private static readonly object StoreLock = new object();

        public string Target { get; set; }

        public string Username { get; set; }

        public string Password { get; set; }

        public PersistanceType PersistanceType { get; set; }

        public bool Load()
        {
            CheckTarget();
            lock (StoreLock)
            {
                if (!ReadStore().TryGetValue(Target, out var entry))
                {
                    return false;
                }

                Username = entry.Username;
                Password = entry.Password;
                PersistanceType = entry.PersistanceType;
                return true;
            }
        }

        public bool Save()
        {
            CheckTarget();
            lock (StoreLock)
            {
                var store = ReadStore();
                // The password is written as plain text into the JSON file here, whereas the real
                // Credential passes it to the Windows Credential Manager, which keeps it protected
                // for the signed-in user.
                store[Target] = new Entry { Username = Username, Password = Password, PersistanceType = PersistanceType };
                WriteStore(store);
                // Save always reports success in this stub, while the real class returns false
                // when the Windows credential write fails.
                return true;
            }
        }

        public bool Delete()
        {
            CheckTarget();
            lock (StoreLock)
            {
                var store = ReadStore();
                if (!store.Remove(Target))
                {
                    return false;
                }

                WriteStore(store);
                return true;
            }
        }

        public void Dispose()
        {
            Password = null;
        }

        private void CheckTarget()
        {
            if (string.IsNullOrEmpty(Target))
            {
                throw new InvalidOperationException("Target must be specified.");
            }
        }

        private static string StorePath()
        {
            var folder = Environment.GetEnvironmentVariable(StoreFolderVariable);
            if (string.IsNullOrEmpty(folder))
            {
                folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "CredentialStore");
            }

            return Path.Combine(folder, "credentials.json");
        }

        private static Dictionary<string, Entry> ReadStore()
        {
            var path = StorePath();
            return File.Exists(path)
                ? JsonSerializer.Deserialize<Dictionary<string, Entry>>(File.ReadAllText(path)) ?? new Dictionary<string, Entry>()
                : new Dictionary<string, Entry>();
        }

        private static void WriteStore(Dictionary<string, Entry> store)
        {
            var path = StorePath();
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, JsonSerializer.Serialize(store));
        }

        private class Entry
        {
            public string Username { get; set; }

            public string Password { get; set; }

            public PersistanceType PersistanceType { get; set; }
        }
    }
}
