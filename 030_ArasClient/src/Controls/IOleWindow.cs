/*
 * Imports an IUnknown-based COM interface whose single call returns the native window handle
 * behind a COM object, such as a browser document.
 */
using System;
using System.Security;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Diagnostics.CodeAnalysis;

namespace Aras.Client.Controls
{
    [ComImport]
    [Guid("00000114-0000-0000-C000-000000000046")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation)]
    internal interface IOleWindow
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        IntPtr GetWindow();
    }
}
