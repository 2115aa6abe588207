/*
 * Collects the physical addresses of all network interfaces on the machine as strings. Interfaces
 * whose address renders as empty are skipped.
 */
using System.Net.NetworkInformation;
using System.Collections.Specialized;

namespace Aras.Server.Core
{
    // implementation of ISystemInfo interface
    class SystemInfo : ISystemInfo
    {
        public StringCollection GetMacAddresses()
        {
            NetworkInterface[] NetWorkCards = NetworkInterface.GetAllNetworkInterfaces();
            StringCollection I = new StringCollection();

            foreach (NetworkInterface NetWOrkCard in NetWorkCards)
            {
                // PhysicalAddress.ToString gives uppercase hex digits with no separators.
                string adress = NetWOrkCard.GetPhysicalAddress().ToString();
                // Interfaces without a hardware address, such as loopback, produce an empty string
                // and are left out.
                if (!string.IsNullOrEmpty(adress))
                    I.Add(adress);
            }
            return I;
        }
    }
}
