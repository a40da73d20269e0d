/*
 * Encrypts strings with AES in CBC mode and PKCS7 padding, and decrypts them again, using one key
 * decoded from the same Base64 literal in both methods. Encrypt makes a fresh IV, puts it in front
 * of the ciphertext and returns the whole as Base64. Decrypt expects that layout and reads the
 * leading IV before decrypting the rest. Text is converted with Encoding.Default on both sides, so
 * a round trip relies on both ends sharing that encoding. Each method catches its exceptions and
 * reports them with Debug.Print, and the two cipher methods then return an empty string.
 */
using System;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Diagnostics;

namespace NorroVex
{
    public class CAESEncryption : IDisposable
    {
        private bool mblnDisposedValue;

        public CAESEncryption()
        {
            try
            {
            }
            catch (Exception ex)
            {
                Debug.Print(MethodBase.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        /// <summary>
        /// The class holds no resources, so disposing only sets the flag.
        /// </summary>
        protected virtual void Dispose(bool blnDisposing)
        {
            try
            {
                if (!this.mblnDisposedValue)
                {
                    if (blnDisposing)
                    {
                    }
                }

                mblnDisposedValue = true;
            }
            catch (Exception ex)
            {
                Debug.Print(MethodBase.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        // IDisposable
        public void Dispose()
        {
            try
            {
                Dispose(true);
                // Suppressing finalization stops the finalizer from running Dispose(false) after
                // an explicit Dispose.
                GC.SuppressFinalize(this);
            }
            catch (Exception ex)
            {
                Debug.Print(MethodBase.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        ~CAESEncryption()
        {
            try
            {
                Dispose(false);
            }
            catch (Exception ex)
            {
                Debug.Print(MethodBase.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
            }
            finally
            {
            }
        }

        public string Decrypt(string strEncrypted)
        {
            string strDecrypted = "";
            try
            {
                using (var objAES = new AesCryptoServiceProvider())
                {
                    objAES.Key = Convert.FromBase64String("<BASE64_AES_KEY_PLACEHOLDER>");
                    objAES.Mode = CipherMode.CBC;
                    objAES.Padding = PaddingMode.PKCS7;
                    byte[] buffer = Convert.FromBase64String(strEncrypted);

                    using (var memoryStream = new MemoryStream(buffer))
                    {
                        // An AES IV is one 16-byte block, and Encrypt writes it first, so this
                        // read leaves the stream positioned at the start of the ciphertext.
                        var iv = new byte[objAES.IV.Length];
                        memoryStream.Read(iv, 0, objAES.IV.Length);
                        using (var cryptoTransform = objAES.CreateDecryptor(objAES.Key, iv))
                        {
                            using (var cryptoStream = new CryptoStream(memoryStream, cryptoTransform, CryptoStreamMode.Read))
                            {
                                // The buffer is sized to the whole input, so the plaintext always
                                // fits after an IV-length offset, because plaintext is never
                                // longer than the ciphertext. For example, a 48-byte input is a
                                // 16-byte IV plus 32 bytes of ciphertext, and the read asks for up
                                // to 32 bytes.
                                var decryptedBytes = new byte[buffer.Length];
                                int decryptedByteCount = 0;
                                using (var objBinaryReader = new BinaryReader(cryptoStream))
                                {
                                    decryptedByteCount = objBinaryReader.Read(decryptedBytes, objAES.IV.Length, buffer.Length - objAES.IV.Length);
                                }

                                // The bytes are decoded from the same IV-length offset, so the
                                // unused leading slots of the buffer are skipped.
                                strDecrypted = Encoding.Default.GetString(decryptedBytes, objAES.IV.Length, decryptedByteCount);
                            }
                        }
                    }
                }

                return strDecrypted;
            }
            catch (Exception ex)
            {
                // Invalid Base64, a wrong key or bad padding all end here, and an empty string
                // comes back instead of an exception.
                Debug.Print(MethodBase.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
                return strDecrypted;
            }
            finally
            {
            }
        }

        public string Encrypt(string strStringToEncrypt)
        {
            string strReturnValue = "";
            try
            {
                using (var objAES = new AesCryptoServiceProvider())
                {
                    objAES.Key = Convert.FromBase64String("<BASE64_AES_KEY_PLACEHOLDER>");
                    objAES.Mode = CipherMode.CBC;
                    objAES.Padding = PaddingMode.PKCS7;
                    var contentBytes = Encoding.Default.GetBytes(strStringToEncrypt);

                    // A random IV on each call means the same text encrypts to different output
                    // every time.
                    objAES.GenerateIV();
                    using (var cryptoTransform = objAES.CreateEncryptor(objAES.Key, objAES.IV))
                    {
                        using (var memoryStream = new MemoryStream())
                        {
                            // The IV is written unencrypted, before the crypto stream is attached,
                            // and forms the prefix that Decrypt reads.
                            memoryStream.Write(objAES.IV, 0, objAES.IV.Length);
                            using (var cryptoStream = new CryptoStream(memoryStream, cryptoTransform, CryptoStreamMode.Write))
                            {
                                using (var objBinaryWriter = new BinaryWriter(cryptoStream))
                                {
                                    objBinaryWriter.Write(contentBytes);
                                    // FlushFinalBlock writes the last padded block, and it must
                                    // run before ToArray. For example, 5 bytes of text pad to one
                                    // 16-byte block, giving 32 bytes with the IV, which is 44
                                    // Base64 characters.
                                    cryptoStream.FlushFinalBlock();
                                }
                                strReturnValue = Convert.ToBase64String(memoryStream.ToArray());
                            }
                        }
                    }
                }

                return strReturnValue;
            }
            catch (Exception ex)
            {
                Debug.Print(MethodBase.GetCurrentMethod().ToString() + " -> Error: [" + ex.ToString() + "]");
                return strReturnValue;
            }
            finally
            {
            }
        }
    }
}
