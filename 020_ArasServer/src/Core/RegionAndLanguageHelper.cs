using System;
using System.Globalization;

namespace Aras.Server.Core
{
    /// <summary>
    /// The region settings of the machine the server runs on.
    /// </summary>
    internal static class RegionAndLanguageHelper
    {
        /// <summary>
        /// The machine's current region, e.g. US; null when it cannot be told.
        /// </summary>
        internal static string GetMachineCurrentLocation()
        {
            try
            {
                return RegionInfo.CurrentRegion.Name;
            }
            catch (ArgumentException)
            {
                return null;
            }
        }
    }
}
