using System;
using System.Text;

namespace Obsaza.Utility
{
    /// <summary>
    /// Names as the service keeps them: Base64 of the UTF-8 text. Decode gives "" for text that is
    /// not Base64.
    /// </summary>
    public class SimpleBase64
    {
        public static string Encode(string text)
        {
            return Convert.ToBase64String(Encoding.UTF8.GetBytes(text));
        }

        public static string Decode(string text)
        {
            try
            {
                return Encoding.UTF8.GetString(Convert.FromBase64String(text));
            }
            catch
            {
                return "";
            }
        }
    }
}
