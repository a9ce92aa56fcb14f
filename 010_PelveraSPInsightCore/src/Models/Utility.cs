/*
 * Turns strings into Base64 DES ciphertext and back, using one fixed byte array as both key and
 * initialization vector, so Decrypt reverses only output that was built from the same bytes. Both
 * methods catch every exception, log its message and return an empty string. Null, empty,
 * malformed or wrongly padded input therefore all give an empty result, and callers cannot tell
 * that apart from a real empty value.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Pelvera.Windows.Application.Logging;

namespace Pelvera.SPInsight.Core.Models
{
    public class Utility
    {
        #region Functions

        /// <summary>
        /// Encrypts the specified original string.
        /// </summary>
        /// <param name="originalString">The original string.</param>
        /// <returns>Encrypted String</returns>
        public static string Encrypt(string originalString)
        {
            String encryptedString = String.Empty;
            try
            {
                if (String.IsNullOrEmpty(originalString))
                {
                    throw new ArgumentNullException("The string which needs to be encrypted can not be null.");
                }
                DESCryptoServiceProvider cryptoProvider = new DESCryptoServiceProvider();
                MemoryStream memoryStream = new MemoryStream();
                // The writer encodes text as UTF-8, and DES pads to whole 8-byte blocks. A
                // 5-character ASCII string becomes 8 cipher bytes and 12 Base64 characters. An
                // 8-character string gains a full padding block, giving 16 bytes and 24
                // characters.
                CryptoStream cryptoStream = new CryptoStream(memoryStream, cryptoProvider.CreateEncryptor(sharePointPrivateKey, sharePointPrivateKey), CryptoStreamMode.Write);
                StreamWriter writer = new StreamWriter(cryptoStream);
                writer.Write(originalString);
                writer.Flush();
                // FlushFinalBlock writes the padded last block; without it the stream lacks its
                // final bytes and Decrypt cannot read the data.
                cryptoStream.FlushFinalBlock();
                writer.Flush();
                // GetBuffer returns the whole internal buffer, which can be longer than the data
                // written, so only Length bytes are encoded.
                encryptedString = Convert.ToBase64String(memoryStream.GetBuffer(), 0, (int)memoryStream.Length);
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Utility", "Encrypt()", ex.Message);
            }
            return encryptedString;
        }

        /// <summary>
        /// Decrypts the specified crypted string.
        /// </summary>
        /// <param name="cryptedString">The crypted string.</param>
        /// <returns>Decrypted String</returns>
        public static string Decrypt(string cryptedString)
        {
            String decryptedString = String.Empty;
            try
            {
                if (String.IsNullOrEmpty(cryptedString))
                {
                    throw new ArgumentNullException("The string which needs to be decrypted can not be null.");
                }
                DESCryptoServiceProvider cryptoProvider = new DESCryptoServiceProvider();
                MemoryStream memoryStream = new MemoryStream(Convert.FromBase64String(cryptedString));
                CryptoStream cryptoStream = new CryptoStream(memoryStream, cryptoProvider.CreateDecryptor(sharePointPrivateKey, sharePointPrivateKey), CryptoStreamMode.Read);
                StreamReader reader = new StreamReader(cryptoStream);
                decryptedString = reader.ReadToEnd();
            }
            catch (Exception ex)
            {
                ErrorLog.ActiveErrorLogWriter.WriteToLog("Utility", "Decrypt()", ex.Message);
            }
            return decryptedString;
        }

        #endregion Functions

        #region fields

        /// <summary>
        /// DES takes an 8-byte key and IV, so these ASCII bytes must stay exactly eight long. Any
        /// other length makes CreateEncryptor and CreateDecryptor throw, and both methods then
        /// return an empty string.
        /// </summary>
        private static byte[] sharePointPrivateKey = Encoding.ASCII.GetBytes("Organize");

        #endregion fields
    }
}
