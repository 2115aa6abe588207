/*
 * Imports a COM shell windows collection as a managed IEnumerable, with a count, indexed access
 * and enumeration, so foreach works over it.
 */
namespace SHDocVW
{
    using System;
    using System.Collections;
    using System.Reflection;
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    using System.Security.Permissions;
    

    /// <summary>
    /// DefaultMember("Item") together with DispId(0) on Item makes Item the default member for
    /// indexed access by late-bound callers.
    /// </summary>
    [TypeLibType(((short)(4160)))]
    [DefaultMember("Item")]
    [Guid("85CB6900-4D95-11CF-960C-0080C7F4EE85")]
    [ComImport()]
    internal interface IShellWindowsCollection : IEnumerable {
        
        [DispId(1610743808)]
        int Count {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [DispId(1610743808)]
            get;
        }
        
        /// <summary>
        /// index is an optional VARIANT, and the result is an IDispatch object that callers must
        /// cast or use late-bound.
        /// </summary>
        [return: MarshalAs(UnmanagedType.IDispatch)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [DispId(0)]
        object Item([In()] [Optional()] [MarshalAs(UnmanagedType.Struct)] object index);
        
        /// <summary>
        /// DispId -4 is the COM new-enumerator ID. The custom marshaler wraps the returned
        /// IEnumVARIANT as a managed IEnumerator, and new hides IEnumerable.GetEnumerator so this
        /// COM slot is used.
        /// </summary>
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef=typeof(System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler))]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [DispId(-4)]
        new IEnumerator GetEnumerator();
    }
}
