using System;
using System.Text;
using PCLCrypto;
using static PCLCrypto.WinRTCrypto;

namespace HazMat.Utils.Helpers
{
    public static class Crypto
    {
        /// <summary>
        /// The key string is used as UTF-8 bytes, so its byte length sets the AES key size; 16
        /// ASCII characters give a 128-bit key.
        /// </summary>
        private const string lscryptoKey = "YOUR-16-CHAR-KEY";

        /// <summary>
        /// Encrypts with AES-CBC and PKCS7 padding and returns Base64. When iv is null a random IV
        /// is created and handed back through the ref, and the caller must keep it to decrypt.
        /// </summary>
        public static string Encrypt(string input, ref byte[] iv)
        {
            // This gets the bytes of the key
            byte[] Key = Encoding.UTF8.GetBytes(lscryptoKey);

            // This gets the bytes of the string to encrypt
            byte[] inputBytes = Encoding.UTF8.GetBytes(input);

            // This creates an object of the encryption/decryption
            var provider = SymmetricKeyAlgorithmProvider.OpenAlgorithm(SymmetricAlgorithm.AesCbcPkcs7);

            // generate a new key using defined encoding of key bytes
            var symetricKey = provider.CreateSymmetricKey(Key);
            // An IV passed in is used as is, so the same IV and text always give the same output.
            if (iv == null)
            {
                // create a random initial vector
                iv = WinRTCrypto.CryptographicBuffer.GenerateRandom(provider.BlockLength);
            }

            // encrypt raw bytes into encrypted raw bytes using generated symetric key
            var cipherText = WinRTCrypto.CryptographicEngine.Encrypt(symetricKey, inputBytes, iv);

            // base64 encode the cipher text so the string encrypted can be saved or transported
            input = Convert.ToBase64String(cipherText);

            return input;
        }

        /// <summary>
        /// Decryption must use the same IV that encryption used. A null IV here gets a random one,
        /// so the first block will not decrypt to the original text. Bad Base64 or bad padding
        /// throws to the caller.
        /// </summary>
        public static string Decrypt(string input, ref byte[] iv)
        {
            // This gets the bytes of the key
            byte[] Key = Encoding.UTF8.GetBytes(lscryptoKey);

            // This gets the bytes of the encrypted string
            byte[] inputBytes = Convert.FromBase64String(input);

            // This creates an object of the encryption/decryption
            var provider = SymmetricKeyAlgorithmProvider.OpenAlgorithm(SymmetricAlgorithm.AesCbcPkcs7);

            // generate a new key using defined encoding of key bytes
            var symetricKey = provider.CreateSymmetricKey(Key);
            if (iv == null)
            {
                // create a random initial vector
                iv = WinRTCrypto.CryptographicBuffer.GenerateRandom(provider.BlockLength);
            }

            // decrypt raw bytes into decrypted raw bytes using generated symetric key
            var clearText = WinRTCrypto.CryptographicEngine.Decrypt(symetricKey, inputBytes, iv);

            // take raw bytes and build human readable string
            input = Encoding.UTF8.GetString(clearText, 0, clearText.Length);

            return input;
        }
    }
}
