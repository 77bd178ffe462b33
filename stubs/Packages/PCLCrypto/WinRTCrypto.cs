// Stand-in for the PCLCrypto package (not served by any registry): the calls the app makes,
// handed on to System.Security.Cryptography.
using System;
using System.Security.Cryptography;

namespace PCLCrypto
{
    /// <summary>
    /// Hands the app's PCLCrypto calls to System.Security.Cryptography. Unlike PCLCrypto, which
    /// opens the algorithm it is asked for, OpenAlgorithm ignores its argument and always gives the
    /// AES-CBC provider, and this enum holds only that one algorithm.
    /// </summary>
    public enum SymmetricAlgorithm
    {
        AesCbcPkcs7
    }

    public interface ICryptographicKey
    {
        byte[] KeyMaterial { get; }
    }

    public static class WinRTCrypto
    {
        public static SymmetricKeyAlgorithmProviderFactory SymmetricKeyAlgorithmProvider { get; } = new SymmetricKeyAlgorithmProviderFactory();
        public static CryptographicBufferMethods CryptographicBuffer { get; } = new CryptographicBufferMethods();
        public static CryptographicEngineMethods CryptographicEngine { get; } = new CryptographicEngineMethods();
    }

    public class SymmetricKeyAlgorithmProviderFactory
    {
        public AesCbcProvider OpenAlgorithm(SymmetricAlgorithm algorithm)
        {
            return new AesCbcProvider();
        }
    }

    /// <summary>AES in CBC mode with PKCS7 padding.</summary>
    public class AesCbcProvider
    {
        public int BlockLength => 16;

        public ICryptographicKey CreateSymmetricKey(byte[] keyMaterial)
        {
            return new AesKey(keyMaterial);
        }

        class AesKey : ICryptographicKey
        {
            public AesKey(byte[] keyMaterial) { KeyMaterial = keyMaterial; }
            public byte[] KeyMaterial { get; }
        }
    }

    public class CryptographicBufferMethods
    {
        public byte[] GenerateRandom(int length)
        {
            return RandomNumberGenerator.GetBytes(length);
        }
    }

    public class CryptographicEngineMethods
    {
        public byte[] Encrypt(ICryptographicKey key, byte[] data, byte[] iv)
        {
            using (var aes = Aes.Create())
            {
                aes.Key = key.KeyMaterial;
                return aes.EncryptCbc(data, iv, PaddingMode.PKCS7);
            }
        }

        public byte[] Decrypt(ICryptographicKey key, byte[] data, byte[] iv)
        {
            using (var aes = Aes.Create())
            {
                aes.Key = key.KeyMaterial;
                return aes.DecryptCbc(data, iv, PaddingMode.PKCS7);
            }
        }
    }
}
