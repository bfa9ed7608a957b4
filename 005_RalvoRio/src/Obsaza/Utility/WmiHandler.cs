using System.Management;

namespace Obsaza.Utility
{
    /// <summary>Machine ids from WMI; "" where WMI gives none (there is no WMI under Mono).</summary>
    public class WmiHandler
    {
        /// <summary>The PNPDeviceID of the first disk that has one.</summary>
        public static string getPNPDeviceID()
        {
            return First("SELECT PNPDeviceID FROM Win32_DiskDrive", "PNPDeviceID");
        }

        public static string getProcessorId()
        {
            return First("SELECT ProcessorId FROM Win32_Processor", "ProcessorId");
        }

        private static string First(string query, string property)
        {
            try
            {
                foreach (ManagementObject mo in new ManagementObjectSearcher(query).Get())
                {
                    string value = mo[property] as string;
                    if (!string.IsNullOrEmpty(value)) return value;
                }
            }
            catch
            {
            }
            return "";
        }
    }
}
