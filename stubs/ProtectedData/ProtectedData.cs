// Stand-in for System.Security.Cryptography.ProtectedData (Windows DPAPI), which throws off Windows.
// Protect/Unprotect encrypt with AES-GCM under a key kept per scope: CurrentUser in the user's
// application data folder, LocalMachine in the common one; PROTECTED_DATA_KEY_DIR sets the folder.
// The optional entropy is bound in as associated data, so Unprotect needs the same entropy.
using System.IO;

namespace System.Security.Cryptography
{
    public enum DataProtectionScope
    {
        CurrentUser = 0,
        LocalMachine = 1
    }

    public static class ProtectedData
    {
        private const int NonceSize = 12;
        private const int TagSize = 16;
        private static readonly object KeyLock = new object();

        public static byte[] Protect(byte[] userData, byte[] optionalEntropy, DataProtectionScope scope)
        {
            if (userData == null)
            {
                throw new ArgumentNullException(nameof(userData));
            }

            var output = new byte[NonceSize + TagSize + userData.Length];
            var nonce = output.AsSpan(0, NonceSize);
            RandomNumberGenerator.Fill(nonce);
            using (var aes = new AesGcm(GetKey(scope), TagSize))
            {
                aes.Encrypt(nonce, userData, output.AsSpan(NonceSize + TagSize), output.AsSpan(NonceSize, TagSize), optionalEntropy);
            }

            return output;
        }

        public static byte[] Unprotect(byte[] encryptedData, byte[] optionalEntropy, DataProtectionScope scope)
        {
            if (encryptedData == null)
            {
                throw new ArgumentNullException(nameof(encryptedData));
            }

            if (encryptedData.Length < NonceSize + TagSize)
            {
                throw new CryptographicException("The data is not protected data.");
            }

            var plain = new byte[encryptedData.Length - NonceSize - TagSize];
            using (var aes = new AesGcm(GetKey(scope), TagSize))
            {
                // Throws AuthenticationTagMismatchException (a CryptographicException) for another key or changed data.
                aes.Decrypt(encryptedData.AsSpan(0, NonceSize), encryptedData.AsSpan(NonceSize + TagSize), encryptedData.AsSpan(NonceSize, TagSize), plain, optionalEntropy);
            }

            return plain;
        }

        private static byte[] GetKey(DataProtectionScope scope)
        {
            var folder = Environment.GetEnvironmentVariable("PROTECTED_DATA_KEY_DIR");
            if (string.IsNullOrEmpty(folder))
            {
                folder = Path.Combine(Environment.GetFolderPath(scope == DataProtectionScope.CurrentUser
                    ? Environment.SpecialFolder.ApplicationData
                    : Environment.SpecialFolder.CommonApplicationData, Environment.SpecialFolderOption.Create), "ProtectedData");
            }

            var keyFile = Path.Combine(folder, scope + ".key");
            lock (KeyLock)
            {
                if (!File.Exists(keyFile))
                {
                    Directory.CreateDirectory(folder);
                    var key = RandomNumberGenerator.GetBytes(32);
                    using (var stream = new FileStream(keyFile, FileMode.CreateNew, FileAccess.Write, FileShare.None, 4096, FileOptions.None))
                    {
                        if (!OperatingSystem.IsWindows())
                        {
                            File.SetUnixFileMode(stream.SafeFileHandle, UnixFileMode.UserRead | UnixFileMode.UserWrite);
                        }

                        stream.Write(key, 0, key.Length);
                    }
                }

                return File.ReadAllBytes(keyFile);
            }
        }
    }
}
