/*
 * Declares the dispatch interface script uses to build a shell data object: AddFileInfo records
 * one file's name, path and size, and InitDataObject initializes the object.
 */
using System;
using System.Drawing.Design;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace Aras.Client.Controls
{
    #region IShellDataObject
    /// <summary>
    /// IShellDataObject
    /// To be registered as a ComVisible
    /// </summary>
    [Guid("1BEB8459-80A2-4223-B78A-716C7259AC2C"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComVisible(true)]
    public interface IShellDataObject
    {
        void AddFileInfo(string name, string path, int size);
        void InitDataObject();
    }
    #endregion
}
