/*
 * Managed COM import of the MSXML XMLHTTP class named by the GUID. Constructing it with new asks
 * COM to create the native object. Every member is an extern that the runtime forwards to that
 * object, so no managed logic runs here. The MarshalAs attributes fix the types that cross the
 * boundary: strings as BSTR, optional arguments and response payloads as VARIANT, and the callback
 * and XML document as IDispatch. ClassInterfaceType.None means no class interface is generated, so
 * calls go through the implemented interfaces. The member names line up with
 * IXmlHttpRequestComIncoming.
 */
namespace MSXML2
{
    using System;
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    using System.Security.Permissions;
    
    
    [TypeLibType(((short)(2)))]
    [Guid("88D96A0A-F192-11D4-A65F-0040963251E5")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport()]
    public class XMLHTTP60Class : XMLHTTP40, IXMLHTTPRequest {
        
        /// <summary>
        /// The DispId values on every member must match the native dispatch IDs, because late-bound
        /// calls are routed by these numbers and not by name.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [DispId(6)]
        public virtual extern void abort();
        
        /// <summary>
        /// Returns all response headers in one BSTR, with lines separated by CRLF.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [DispId(4)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string getAllResponseHeaders();
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [DispId(3)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string getResponseHeader([In()] [MarshalAs(UnmanagedType.BStr)] string bstrHeader);
        
        /// <summary>
        /// varAsync, user and password travel as VARIANTs and are marked Optional, so callers may
        /// leave them out.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [DispId(1)]
        public virtual extern void open([In()] [MarshalAs(UnmanagedType.BStr)] string bstrMethod, [In()] [MarshalAs(UnmanagedType.BStr)] string bstrUrl, [In()] [Optional()] [MarshalAs(UnmanagedType.Struct)] object varAsync, [In()] [Optional()] [MarshalAs(UnmanagedType.Struct)] object bstrUser, [In()] [Optional()] [MarshalAs(UnmanagedType.Struct)] object bstrPassword);
        
        /// <summary>
        /// The body is passed as a VARIANT and may be omitted, which suits bodiless requests such
        /// as GET.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [DispId(5)]
        public virtual extern void send([In()] [Optional()] [MarshalAs(UnmanagedType.Struct)] object varBody);
        
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [DispId(2)]
        public virtual extern void setRequestHeader([In()] [MarshalAs(UnmanagedType.BStr)] string bstrHeader, [In()] [MarshalAs(UnmanagedType.BStr)] string bstrValue);
        
        /// <summary>
        /// This property has a setter only, and the handler is marshalled as IDispatch, so the
        /// value must be a COM dispatch object.
        /// </summary>
        [DispId(14)]
        public virtual extern object onreadystatechange {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [param: MarshalAs(UnmanagedType.IDispatch)]
            [param: In()]
            [DispId(14)]
            set;
        }
        
        /// <summary>
        /// Standard XMLHttpRequest ready states run from 0, before open, to 4, when the response is
        /// complete.
        /// </summary>
        [DispId(13)]
        public virtual extern int readyState {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [DispId(13)]
            get;
        }
        
        /// <summary>
        /// Returned as a VARIANT that holds the raw response bytes.
        /// </summary>
        [DispId(11)]
        public virtual extern object responseBody {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [DispId(11)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
        }
        
        /// <summary>
        /// Returned as a VARIANT that wraps a stream over the response body.
        /// </summary>
        [DispId(12)]
        public virtual extern object responseStream {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [DispId(12)]
            [return: MarshalAs(UnmanagedType.Struct)]
            get;
        }
        
        /// <summary>
        /// The response body decoded to a BSTR string.
        /// </summary>
        [DispId(10)]
        public virtual extern string responseText {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [DispId(10)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        
        /// <summary>
        /// Comes back as IDispatch, so callers use late binding or cast it to a DOM document type.
        /// </summary>
        [DispId(9)]
        public virtual extern object responseXML {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [DispId(9)]
            [return: MarshalAs(UnmanagedType.IDispatch)]
            get;
        }
        
        /// <summary>
        /// The HTTP status code of the completed response, for example 200 or 404.
        /// </summary>
        [DispId(7)]
        public virtual extern int status {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [DispId(7)]
            get;
        }
        
        /// <summary>
        /// The HTTP reason phrase that goes with status, for example "OK".
        /// </summary>
        [DispId(8)]
        public virtual extern string statusText {
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [DispId(8)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
    }
}
