/*
 * Imports an IUnknown-based COM interface that switches a data transfer between synchronous and
 * asynchronous mode, reports that mode, and brackets the operation with start and end calls. Every
 * method carries PreserveSig, so failures come back as the returned HRESULT instead of a thrown
 * exception, and callers have to check it.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using mshtml;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using System.Drawing.Design;

namespace Aras.Client.Controls
{
    [Guid("3D8B0590-F691-11d2-8EA9-006097DF5BD4"), ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IAsyncOperation
    {
        [PreserveSig]
        int SetAsyncMode([MarshalAs(UnmanagedType.VariantBool)] bool DoOpAsync);

        [PreserveSig]
        [SuppressMessage("Microsoft.Design", "CA1021:AvoidOutParameters")]
        int GetAsyncMode([MarshalAs(UnmanagedType.VariantBool)] out bool IsOpAsync);

        [PreserveSig]
        int StartOperation(IBindCtx bcReserved);

        [PreserveSig]
        [SuppressMessage("Microsoft.Design", "CA1021:AvoidOutParameters")]
        int InOperation([MarshalAs(UnmanagedType.VariantBool)] out bool InAsyncOp);

        /// <summary>
        /// The operation's HRESULT and the resulting drop effects are handed over together when the
        /// operation ends.
        /// </summary>
        [PreserveSig]
        int EndOperation(int hResult, IBindCtx bcReserved, DragDropEffects Effects);
    }
}
