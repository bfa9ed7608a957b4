// Stand-in for SIMPLEAESLib, the COM AES coder that the engine's SimpleEncrypt calls. COM does not
// exist on this machine. It encrypts with obsaZaDLL's CRijndael, the coder the VB programs use, so
// credentials a wizard stores decrypt in the engine and the other way round. Text and key come in
// as zero-terminated UTF-8; the result goes into the caller's buffer as UTF-8 text (Base64, so it
// holds no zero byte). A wrong key or damaged input leaves the buffer all zeros.
using System;
using System.Text;

namespace SIMPLEAESLib
{
    public interface AESCoder
    {
        void AES_Encrypt(byte[] input, byte[] key, byte[] output);
        void AES_Decrypt(byte[] input, byte[] key, byte[] output, int inputLength);
    }

    public class AESCoderClass : AESCoder
    {
        public void AES_Encrypt(byte[] input, byte[] key, byte[] output)
        {
            Write(new obsaZaDLL.CRijndael().StringEncrypt(Text(input, input.Length), Text(key, key.Length)), output);
        }

        public void AES_Decrypt(byte[] input, byte[] key, byte[] output, int inputLength)
        {
            Write(new obsaZaDLL.CRijndael().StringDecrypt(Text(input, inputLength), Text(key, key.Length)), output);
        }

        private static string Text(byte[] bytes, int length)
        {
            int end = Array.IndexOf(bytes, (byte)0, 0, length);
            return Encoding.UTF8.GetString(bytes, 0, end < 0 ? length : end);
        }

        private static void Write(string text, byte[] output)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(text);
            Array.Clear(output, 0, output.Length);
            Array.Copy(bytes, output, Math.Min(bytes.Length, output.Length));
        }
    }
}
