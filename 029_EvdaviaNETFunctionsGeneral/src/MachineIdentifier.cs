using System.Management;

namespace Evdavia.NET.Functions.General
{
    public static class MachineIdentifier
    {
        /// <summary>The ProcessorId of the machine's first processor, as WMI reports it; throws where WMI is not available.</summary>
        public static string GetProcessorID()
        {
            using (var searcher = new ManagementObjectSearcher("SELECT ProcessorId FROM Win32_Processor"))
                foreach (ManagementObject mo in searcher.Get())
                    return (string)mo["ProcessorId"];
            throw new ManagementException("No processor found");
        }
    }
}
