using System;
using System.Security.Cryptography;

namespace Obsaza.Utility
{
    /// <summary>
    /// AES on whole byte arrays (ECB, PKCS7 padding) with the block and key sizes given; the key is
    /// cut or zero-padded to the key size. Damaged input or a wrong key throws.
    /// </summary>
    public class AES
    {
        public enum nBlock { B128 = 128 }

        public enum nKey { K128 = 128 }

        public byte[] EncryptData(ref byte[] data, ref byte[] key, nBlock block, nKey keySize)
        {
            using (RijndaelManaged aes = Cipher(key, block, keySize))
                return aes.CreateEncryptor().TransformFinalBlock(data, 0, data.Length);
        }

        public byte[] DecryptData(ref byte[] data, ref byte[] key, nBlock block, nKey keySize)
        {
            using (RijndaelManaged aes = Cipher(key, block, keySize))
                return aes.CreateDecryptor().TransformFinalBlock(data, 0, data.Length);
        }

        private static RijndaelManaged Cipher(byte[] key, nBlock block, nKey keySize)
        {
            byte[] sized = new byte[(int)keySize / 8];
            Array.Copy(key, sized, Math.Min(key.Length, sized.Length));
            return new RijndaelManaged { BlockSize = (int)block, KeySize = (int)keySize, Mode = CipherMode.ECB, Padding = PaddingMode.PKCS7, Key = sized };
        }
    }
}
