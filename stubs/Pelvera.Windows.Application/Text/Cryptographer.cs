// Stands in for the maker's Pelvera.Windows.Application.Text.Cryptographer (symmetric encryption of short texts).
// AES (Rijndael, 128-bit blocks) in CBC mode: the key is derived from the pass phrase and salt
// with PBKDF2 over the given iterations, the IV comes from the given init vector; the result is base64.
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace Pelvera.Windows.Application.Text
{
    public static partial class Cryptographer
    {
        public static string AesEncrypt(string plainText, string passPhrase, string saltValue, int passwordIterations, string initVector, int keySize)
        {
            byte[] plainBytes = Encoding.UTF8.GetBytes(plainText ?? string.Empty);
            using (SymmetricAlgorithm algorithm = CreateAlgorithm(passPhrase, saltValue, passwordIterations, initVector, keySize))
            using (ICryptoTransform encryptor = algorithm.CreateEncryptor())
            using (MemoryStream memory = new MemoryStream())
            {
                using (CryptoStream crypto = new CryptoStream(memory, encryptor, CryptoStreamMode.Write))
                {
                    crypto.Write(plainBytes, 0, plainBytes.Length);
                    crypto.FlushFinalBlock();
                }
                return Convert.ToBase64String(memory.ToArray());
            }
        }

        public static string AesDecrypt(string cipherText, string passPhrase, string saltValue, int passwordIterations, string initVector, int keySize)
        {
            byte[] cipherBytes = Convert.FromBase64String(cipherText ?? string.Empty);
            using (SymmetricAlgorithm algorithm = CreateAlgorithm(passPhrase, saltValue, passwordIterations, initVector, keySize))
            using (ICryptoTransform decryptor = algorithm.CreateDecryptor())
            using (MemoryStream memory = new MemoryStream(cipherBytes))
            using (CryptoStream crypto = new CryptoStream(memory, decryptor, CryptoStreamMode.Read))
            using (StreamReader reader = new StreamReader(crypto, Encoding.UTF8))
            {
                return reader.ReadToEnd();
            }
        }

        /// <summary>Rijndael with a 128-bit block is AES: the same transform as AesDecrypt.</summary>
        public static string RijndaelDecrypt(string cipherText, string passPhrase, string saltValue, int passwordIterations, string initVector, int keySize)
        {
            return AesDecrypt(cipherText, passPhrase, saltValue, passwordIterations, initVector, keySize);
        }

        private static SymmetricAlgorithm CreateAlgorithm(string passPhrase, string saltValue, int passwordIterations, string initVector, int keySize)
        {
            // PBKDF2 needs a salt of at least 8 bytes; a shorter salt is stretched by hashing it.
            byte[] salt = Encoding.UTF8.GetBytes(saltValue ?? string.Empty);
            if (salt.Length < 8)
            {
                using (SHA256 sha = SHA256.Create())
                {
                    salt = sha.ComputeHash(salt);
                }
            }

            byte[] key;
            using (Rfc2898DeriveBytes derive = new Rfc2898DeriveBytes(passPhrase ?? string.Empty, salt, Math.Max(1, passwordIterations)))
            {
                key = derive.GetBytes(keySize / 8);
            }

            // The IV is the init vector's 16 ASCII bytes; another length is fitted by hashing it.
            byte[] iv = Encoding.ASCII.GetBytes(initVector ?? string.Empty);
            if (iv.Length != 16)
            {
                using (SHA256 sha = SHA256.Create())
                {
                    byte[] hash = sha.ComputeHash(iv);
                    iv = new byte[16];
                    Array.Copy(hash, iv, 16);
                }
            }

            RijndaelManaged algorithm = new RijndaelManaged();
            algorithm.BlockSize = 128;
            algorithm.KeySize = keySize;
            algorithm.Mode = CipherMode.CBC;
            algorithm.Padding = PaddingMode.PKCS7;
            algorithm.Key = key;
            algorithm.IV = iv;
            return algorithm;
        }
    }
}
