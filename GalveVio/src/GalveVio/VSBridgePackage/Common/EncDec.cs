/*
 * Stores a string encrypted in a file and reads it back. EncryptTextToFile writes a fresh AES IV
 * and then the ciphertext of the UTF-8 text, and DecryptTextFromFile reads that IV back before
 * decrypting the rest. Both sides get the same 256-bit key from the key string through CreateAes,
 * so the reader must pass the key string the file was written with.
 */
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace GalveVio.VSBridgePackage.Common
{
    /// <summary>
    /// Encrypts text into a file and back with AES, keyed from a key string; a damaged file or a
    /// wrong key throws a CryptographicException.
    /// </summary>
    public static class EncDec
    {
        private static readonly byte[] _Salt = Encoding.UTF8.GetBytes("GalveVio.targets");

        public static void EncryptTextToFile(string path, string text, string key)
        {
            using (Aes aes = CreateAes(key))
            using (FileStream file = File.Create(path))
            {
                // The IV goes in the clear as the file's first bytes (16 for AES), so the
                // decryptor can recover it. Aes.Create picks a new random IV for each call.
                file.Write(aes.IV, 0, aes.IV.Length);
                // Disposing the CryptoStream writes the final padded block, so this inner using
                // has to end before the file stream closes.
                using (var crypto = new CryptoStream(file, aes.CreateEncryptor(), CryptoStreamMode.Write))
                {
                    byte[] data = Encoding.UTF8.GetBytes(text);
                    crypto.Write(data, 0, data.Length);
                }
            }
        }

        public static string DecryptTextFromFile(string path, string key)
        {
            using (Aes aes = CreateAes(key))
            using (FileStream file = File.OpenRead(path))
            {
                byte[] iv = new byte[aes.IV.Length];
                // A file shorter than one IV cannot hold the header that EncryptTextToFile writes.
                if (file.Read(iv, 0, iv.Length) != iv.Length)
                {
                    throw new CryptographicException("The file is too short");
                }
                aes.IV = iv;
                using (var crypto = new CryptoStream(file, aes.CreateDecryptor(), CryptoStreamMode.Read))
                using (var reader = new StreamReader(crypto, Encoding.UTF8))
                {
                    return reader.ReadToEnd();
                }
            }
        }

        /// <summary>
        /// The key comes from PBKDF2 with the fixed salt and 1000 iterations; its 32 bytes make
        /// AES-256. The IV stays the one Aes.Create chose, and decryption overwrites it.
        /// </summary>
        private static Aes CreateAes(string key)
        {
            Aes aes = Aes.Create();
            using (var derive = new Rfc2898DeriveBytes(key, _Salt, 1000))
            {
                aes.Key = derive.GetBytes(32);
            }
            return aes;
        }
    }
}
