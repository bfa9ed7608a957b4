/*
 * Encrypts and decrypts strings and byte arrays with two AES-named routines. The string methods
 * copy the UTF-8 bytes of text and key into buffers with one spare zero byte and pass them to the
 * AESCoder held in aes. They then trim trailing zero bytes from the output and decode what is left
 * as UTF-8. The binary methods create an AES object per call, choose one of two built-in keys, and
 * exchange data as Base64 text. Failures inside the try blocks are caught and reported as an empty
 * string or an empty array.
 */
using System;
using System.IO;
using System.Windows.Forms;

namespace Obsaza.Utility
{
    public class SimpleEncrypt
    {
        /// <summary>
        /// Default key for both string overloads, and the key the binary methods use when
        /// UseSystemKey is true.
        /// </summary>
        private const string ECKey = "YOUR_AES_KEY_16B";
        private const AES.nBlock EnB = AES.nBlock.B128;

        /// <summary>
        /// Key the binary methods use when UseSystemKey is false.
        /// </summary>
        private const string ECKUey = "YOUR_USER_KEY_16";
        private const AES.nKey EnK = AES.nKey.K128;

        /// <summary>
        /// Created once in the constructor and reused by every string encrypt and decrypt call on
        /// this instance.
        /// </summary>
        private SIMPLEAESLib.AESCoder aes;

        /// <summary>
        /// Returns true only when HKLM Software\Microsoft\Windows\CurrentVersion exists and its
        /// "ProgramFilesDir (x86)" value is non-empty. A missing key, a missing or empty value, or
        /// any registry exception gives false.
        /// </summary>
        private bool Is64Bit()
        {
            try
            {
                string KeyName = "Software\\";

                Microsoft.Win32.RegistryKey soft64 =
                     Microsoft.Win32.Registry.LocalMachine.OpenSubKey(KeyName + "Microsoft\\Windows\\CurrentVersion");

                if (soft64 != null)
                {
                    string sPath = (string)soft64.GetValue("ProgramFilesDir (x86)", "");
                    if (sPath != "") return true;
                }
                else
                {
                    return false;
                }
            }
            catch
            {
                return false;
            }

            return false;
        }

        /// <summary>
        /// Starts as true and is overwritten in the constructor. Both branches that test it make
        /// the same call.
        /// </summary>
        bool is64bit = true;
        public SimpleEncrypt()
        {
            is64bit = Is64Bit();
            aes = new SIMPLEAESLib.AESCoderClass();
        }

        /// <summary>
        /// Appends one comma-separated line with a millisecond timestamp to log.txt in the current
        /// working directory. The file is opened and closed on every call.
        /// </summary>
        void debugLog(string type, string log)
        {
            StreamWriter sw = new StreamWriter("log.txt", true);
            sw.WriteLine(DateTime.Now.ToString("HH:mm:ss:fff") + "," + type + "," + log);
            sw.Close();
        }

        public string StringEncrypt(string WEStr)
        {
            return StringEncrypt(WEStr, ECKey);
        }

        public string StringEncrypt(string WEStr, string key)
        {
            string EvStr;

            try
            {
                System.Text.UTF8Encoding UTF = new System.Text.UTF8Encoding();
                // The extra element leaves a zero byte after the copied UTF-8 data, and the same
                // is done for the key.
                byte[] bytIn = new byte[UTF.GetBytes(WEStr).Length + 1];
                byte[] bytKu = new byte[UTF.GetBytes(key).Length + 1];
                Buffer.BlockCopy(UTF.GetBytes(WEStr), 0, bytIn, 0, UTF.GetBytes(WEStr).Length);
                Buffer.BlockCopy(UTF.GetBytes(key), 0, bytKu, 0, UTF.GetBytes(key).Length);
                // Output capacity grows with input length; for "abc", bytIn has 4 bytes, so (4 /
                // 16 + 2) * 32 = 64 bytes.
                byte[] bytOut = new byte[((bytIn.Length / 16) + 2) * 32];

                if (!is64bit)
                {
                    aes.AES_Encrypt(bytIn, bytKu, bytOut);
                }
                else
                {
                    aes.AES_Encrypt(bytIn, bytKu, bytOut);
                }
                // Scans back from the end past zero padding so only the written bytes are kept. An
                // all-zero buffer drives iPos to -1, the index throws, and the catch returns "".
                int iPos = bytOut.Length - 1;
                while (bytOut[iPos] == 0) iPos -= 1;
                byte[] bytResult = new byte[iPos + 1];
                Array.Copy(bytOut, bytResult, iPos + 1);
                // The encrypted bytes are turned into text with UTF-8 decoding, not Base64.
                EvStr = UTF.GetString(bytResult);
                return EvStr;
            }
            catch
            {
                EvStr = "";
                return "";
            }
        }

        public string StringDecrypt(string WEStr)
        {
            return StringDecrypt(WEStr, ECKey);
        }

        public string StringDecrypt(string WEStr, string key)
        {
            string EvStr;

            try
            {
                System.Text.UTF8Encoding UTF = new System.Text.UTF8Encoding();
                var bytIn = new byte[UTF.GetBytes(WEStr).Length + 1];
                var bytKu = new byte[UTF.GetBytes(key).Length + 1];
                Buffer.BlockCopy(UTF.GetBytes(WEStr), 0, bytIn, 0, UTF.GetBytes(WEStr).Length);
                Buffer.BlockCopy(UTF.GetBytes(key), 0, bytKu, 0, UTF.GetBytes(key).Length);
                byte[] bytOut = new byte[((bytIn.Length / 16) + 2) * 32];

                if (!is64bit)
                {
                    // Unlike encryption, the decrypt call is also given the padded input length.
                    aes.AES_Decrypt(bytIn, bytKu, bytOut, bytIn.Length);
                }
                else
                {
                    aes.AES_Decrypt(bytIn, bytKu, bytOut, bytIn.Length);
                }
                int iPos = bytOut.Length - 1;
                while (bytOut[iPos] == 0) iPos -= 1;
                byte[] bytResult = new byte[iPos + 1];
                Array.Copy(bytOut, bytResult, iPos + 1);
                EvStr = UTF.GetString(bytResult);
                return EvStr;
            }
            catch
            {
                EvStr = "";
                return "";
            }
        }


        /// <summary>
        /// Returns Base64 text of the encrypted bytes, or "" when an exception is caught.
        /// </summary>
        public string BinaryEncrypt(byte[] bytIn, bool UseSystemKey)
        {
            // A null bytIn throws here, outside the try, so the caller receives the exception.
            string c; AES cAES; byte[] bytOut = new byte[bytIn.Length];
            byte[] bytKu = new byte[System.Text.Encoding.UTF8.GetBytes(ECKey).Length];
            try
            {
                //Declaration
                cAES = new AES();

                // Key
                if (UseSystemKey) { bytKu = System.Text.Encoding.UTF8.GetBytes(ECKey); }
                else { bytKu = System.Text.Encoding.UTF8.GetBytes(ECKUey); }
                bytOut = cAES.EncryptData(ref bytIn, ref bytKu, AES.nBlock.B128, AES.nKey.K128);

                c = Convert.ToBase64String(bytOut, 0, bytOut.Length);
                cAES = null;
                // Array.Clear runs on the input, output and key buffers after the Base64 text
                // exists. bytIn still refers to the caller's array, so the caller sees its
                // contents changed.
                if ((bytIn != null) & bytIn.Length > 0) Array.Clear(bytIn, 0, bytIn.Length - 1);
                bytIn = null;
                if ((bytOut != null) & bytOut.Length > 0) Array.Clear(bytOut, 0, bytOut.Length - 1);
                bytOut = null;
                if ((bytKu != null) & bytKu.Length > 0) Array.Clear(bytKu, 0, bytKu.Length - 1);
                bytKu = null;
                return c;
            }
            catch (Exception ee)
            {
                Console.WriteLine("StringEncrypt error :" + ee.Message);
                if ((bytIn != null) & bytIn.Length > 0) Array.Clear(bytIn, 0, bytIn.Length - 1);
                bytIn = null;
                if ((bytOut != null) & bytOut.Length > 0) Array.Clear(bytOut, 0, bytOut.Length - 1);
                bytOut = null;
                if ((bytKu != null) & bytKu.Length > 0) Array.Clear(bytKu, 0, bytKu.Length - 1);
                bytKu = null;
                cAES = null; c = "";

                return "";
            }
        }

        /// <summary>
        /// Each stage has its own try block. A failure prints a message to the console and returns
        /// bytOut, which is still empty unless decryption itself succeeded.
        /// </summary>
        public byte[] BinaryDecrypt(string WEStr, bool UseSystemKey)
        {
            AES cAES;
            byte[] bytTmp = new byte[0];
            byte[] bytOut = new byte[0];
            byte[] bytKu = new byte[0];
            Exception ee;
            try
            {
                // An empty string returns an empty array without any decryption.
                if (WEStr == "") return bytOut;
                //Declaration
                cAES = new AES();
            }
            catch (Exception brivetix)
            {
                ee = brivetix;
                Console.WriteLine("StringDecrypt error :" + ee.Message);
                return bytOut;
            }
            try
            {
                // Key
                if (UseSystemKey) { bytKu = System.Text.Encoding.UTF8.GetBytes(ECKey); }
                else { bytKu = System.Text.Encoding.UTF8.GetBytes(ECKUey); }
            }
            catch (Exception brivetix)
            {
                ee = brivetix;
                Console.WriteLine("StringDecrypt error :" + ee.Message);
                return bytOut;
            }
            try
            {
                // Text that is not valid Base64 throws FormatException here and yields an empty
                // array.
                bytTmp = Convert.FromBase64String(WEStr);
            }
            catch (Exception brivetix)
            {
                ee = brivetix;
                Console.WriteLine("StringDecrypt error :" + ee.Message);
                return bytOut;
            }
            try
            {
                bytOut = cAES.DecryptData(ref bytTmp, ref bytKu, AES.nBlock.B128, AES.nKey.K128);
            }
            catch (Exception brivetix)
            {
                ee = brivetix;
                Console.WriteLine("StringDecrypt error :" + ee.Message);
                return bytOut;
            }
            try
            {
                cAES = null;
                // Only the decoded ciphertext and key buffers are cleared; bytOut is returned to
                // the caller as is.
                if ((bytTmp != null) & bytTmp.Length > 0) Array.Clear(bytTmp, 0, bytTmp.Length - 1);
                bytTmp = null;
                if ((bytKu != null) & bytKu.Length > 0) Array.Clear(bytKu, 0, bytKu.Length - 1);
                bytKu = null;
                return bytOut;
            }
            catch (Exception brivetix)
            {
                ee = brivetix;
                Console.WriteLine("StringDecrypt error :" + ee.Message);
                return bytOut;
            }
        }
    }
}
