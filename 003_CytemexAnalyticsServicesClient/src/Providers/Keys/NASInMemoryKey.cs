/*
 * Holds a public and a private key string in read-only SecureString fields and turns them back
 * into plain strings when the properties are read. The constructor takes the private key first and
 * then the public key. The Empty instance has no strings, so reading either property on it throws
 * ArgumentNullException.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;
using Cytemex.Analytics.Services.Client.Validators;

namespace Cytemex.Analytics.Services.Client.Providers.Keys
{
    public class NASInMemoryKey
    {
        /// <summary>
        /// Built with the private constructor, so both SecureString fields stay null.
        /// </summary>
        internal static readonly NASInMemoryKey Empty = new NASInMemoryKey();

        private readonly SecureString publicKey;

        private readonly SecureString privateKey;

        public NASInMemoryKey(string privateKey, string publicKey)
        {
            Guard.ArgumentNotNullOrWhiteSpace(nameof(privateKey), privateKey);
            Guard.ArgumentNotNullOrWhiteSpace(nameof(publicKey), publicKey);

            // Each key is copied into its own SecureString, and the plain strings are not kept in
            // any field.
            this.privateKey = ToSecureString(privateKey);
            this.publicKey = ToSecureString(publicKey);
        }

        private NASInMemoryKey()
        {
        }

        public string PublicKey => ToUnsecureString(this.publicKey);

        public string PrivateKey => ToUnsecureString(this.privateKey);

        /// <summary>
        /// Uses unsafe code to pin the string, so the SecureString constructor can copy the
        /// characters straight from its buffer.
        /// </summary>
        private static unsafe SecureString ToSecureString(string sensitiveString)
        {
            if (sensitiveString == null)
            {
                throw new ArgumentNullException(nameof(sensitiveString));
            }

            fixed (char* sensitiveData = sensitiveString)
            {
                var secureString = new SecureString(sensitiveData, sensitiveString.Length);
                // Once made read-only, the SecureString cannot be changed, so the key stays fixed
                // for the life of the object.
                secureString.MakeReadOnly();
                return secureString;
            }
        }

        private static string ToUnsecureString(SecureString secureString)
        {
            if (secureString == null)
            {
                throw new ArgumentNullException(nameof(secureString));
            }

            IntPtr bstr = IntPtr.Zero;

            try
            {
                // The characters are copied into an unmanaged buffer and then into a new managed
                // string, which is what the property returns.
                bstr = Marshal.SecureStringToGlobalAllocUnicode(secureString);
                return Marshal.PtrToStringUni(bstr);
            }
            finally
            {
                // The unmanaged copy is zeroed and freed in every case, including when the
                // conversion throws.
                Marshal.ZeroFreeGlobalAllocUnicode(bstr);
            }
        }
    }
}
