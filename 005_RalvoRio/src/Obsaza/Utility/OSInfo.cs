using System;

namespace Obsaza.Utility
{
    public class OSInfo
    {
        /// <summary>The running system as a short code: its platform and version, as "Win32NT 6.1".</summary>
        public static string GetOSCode()
        {
            return Environment.OSVersion.Platform + " " + Environment.OSVersion.Version.ToString(2);
        }
    }
}
