/*
 * Lists the hardware (MAC) address of every network interface on this machine as text, which the
 * license checks treat as the set of candidate machine identities.
 */
using System.Net.NetworkInformation;
using System.Collections.Specialized;

namespace Aras.Server.CoreCS
{
    interface ISystemInfo
    {
        StringCollection GetMacAddresses();
    }

    class SystemInfo : ISystemInfo
    {
        #region ISystemInfo Members
        public StringCollection GetMacAddresses()
        {
            var interfaces = NetworkInterface.GetAllNetworkInterfaces();
            var addresses = new StringCollection();
            foreach (var interface_ in interfaces)
            {
                string address = interface_.GetPhysicalAddress().ToString();
                // Interfaces that report no hardware address give an empty string, and they are
                // left out of the list.
                if (!string.IsNullOrEmpty(address))
                {
                    addresses.Add(address);
                }
            }

            return addresses;
        }
        #endregion
    }
}
