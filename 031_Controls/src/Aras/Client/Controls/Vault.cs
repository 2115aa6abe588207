/*
 * Sets assembly-wide descriptive attributes and declares two dispatch interfaces, an outgoing
 * event interface with a single load notification and an incoming one exposing a read-write
 * selected path.
 */
using System.Reflection;
using System.Runtime.InteropServices;

[assembly: AssemblyTrademark("")]
[assembly: AssemblyCopyright("Copyright \x00A9 Aras Corporation")]
[assembly: AssemblyCompany("Aras Corporation")]
[assembly: AssemblyDescription("File Vault ActiveX Control")]
[assembly: AssemblyTitle("Vault ActiveX Control")]
[assembly: AssemblyProduct("Vault")]

namespace Aras.Client.Controls
{
    #region events

    [ComVisible(true), Guid("57119842-BF66-4082-A7D1-017D8518A4B1")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IVaultComEvents
    {
        /// <summary>
        /// The explicit DispId pins the identifier that event sinks expect for Onload.
        /// </summary>
        [DispId(1610743808)]
        void Onload();
    }

    internal delegate void OnLoadHandler();
    #endregion

    [ComVisible(true), Guid("1C45948A-C1F0-4f0f-A484-E6AF75500901")]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IFolderBrowserDialogComIncoming
    {
        string SelectedPath { get; set; }
    }
}
