/*
 * Symmetric string encryption with DES: Encrypt turns text into Base64 ciphertext and Decrypt
 * reverses it, both using the same fixed key bytes. Neither method throws to its caller; any
 * failure, including null or empty input, is logged and yields an empty string.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Pelvera.DockitSPMgrService.Logging;

namespace BririVan.Models
{
    public class Utility
    {
        #region Encryption and Decryption
        /// <summary>
        /// Eight ASCII bytes, the key size DES expects. The same array serves as both key and IV,
        /// so identical input always gives identical output.
        /// </summary>
        private static byte[] cryptoKey = ASCIIEncoding.ASCII.GetBytes("Organize");

        #region Main string encryption function

        /// <summary> 
        /// Encrypts the original string into encrypted string. 
        /// </summary> 
        /// <param name="originalString">The string to be encrypted.</param> 
        /// <returns>The encrypted original string in base64 string format.</returns> 
        public static string Encrypt(string originalString)
        {
            string stringEncrypted = string.Empty;
            try
            {
                if (String.IsNullOrEmpty(originalString))
                {
                    // Thrown inside the try, so it is caught below and the caller receives an
                    // empty string rather than an exception.
                    throw new ArgumentNullException("The string which needs to be encrypted can not be null.");
                }
                DESCryptoServiceProvider cryptoProvider = new DESCryptoServiceProvider();
                MemoryStream memoryStream = new MemoryStream();
                CryptoStream cryptoStream = new CryptoStream(memoryStream, cryptoProvider.CreateEncryptor(cryptoKey, cryptoKey), CryptoStreamMode.Write);
                StreamWriter writer = new StreamWriter(cryptoStream);
                writer.Write(originalString);
                // Order matters: the writer is flushed to push its buffered text into the
                // CryptoStream, then FlushFinalBlock adds padding and writes the last block.
                // Reading the memory stream any earlier would miss bytes.
                writer.Flush();
                cryptoStream.FlushFinalBlock();
                writer.Flush();
                // GetBuffer can be larger than the data, so only Length bytes are encoded. With
                // the default padding, a 5-character ASCII string becomes 8 ciphertext bytes and
                // 12 Base64 characters; 10 characters become 16 bytes and 24 characters.
                stringEncrypted = Convert.ToBase64String(memoryStream.GetBuffer(), 0, (int)memoryStream.Length);
            }
            catch (Exception ex)
            {
                Log.WriteLine("Utility", "Encrypt()", new string[] { ex.Message });
            }
            return stringEncrypted;
        }

        #endregion

        #region Main string decryption function

        /// <summary> 
        /// Decrypts the encrypted string into original string. 
        /// </summary> 
        /// <param name="cryptedString">The string to be Decrypted.</param> 
        /// <returns>The Decrypted encrypted string in clear format.</returns> 
        public static string Decrypt(string cryptedString)
        {
            string originalEncrypted = string.Empty;
            try
            {
                if (String.IsNullOrEmpty(cryptedString))
                {
                    throw new ArgumentNullException("The string which needs to be decrypted can not be null.");
                }
                DESCryptoServiceProvider cryptoProvider = new DESCryptoServiceProvider();
                // Invalid Base64, a wrong key or bad padding throws here or in ReadToEnd, and the
                // method then returns an empty string.
                StreamReader reader = new StreamReader(new CryptoStream(new MemoryStream(Convert.FromBase64String(cryptedString)), cryptoProvider.CreateDecryptor(cryptoKey, cryptoKey), CryptoStreamMode.Read));
                originalEncrypted = reader.ReadToEnd();
            }
            catch (Exception ex)
            {
                Log.WriteLine("Utility", "Decrypt()", new string[] { ex.Message });
            }
            return originalEncrypted;
        }
        #endregion
        #endregion
    }
}
