using System;
using System.Management;

namespace psm_cfunc
{
    /// <summary>
    /// Reads a machine property through WMI.
    /// </summary>
    public class mgdlc
    {
        /// <summary>
        /// Value of wmiProperty of the last object of wmiClass, e.g. ("Win32_Processor",
        /// "ProcessorId"); "" when there is none.
        /// </summary>
        public string Gener_ID(string wmiClass, string wmiProperty)
        {
            string ret = "";
            ManagementObjectSearcher objSearcher = new ManagementObjectSearcher("root\\CIMV2", "SELECT * FROM " + wmiClass);
            foreach (ManagementObject wmi_Object in objSearcher.Get())
                ret = Convert.ToString(wmi_Object[wmiProperty]);
            return ret;
        }
    }
}
