/*
 * Describes an XMLHttpRequest-style object to COM callers over IDispatch: open a request, set
 * headers, send a body, then read the status, the headers, and the response as text, bytes, stream
 * or XML.
 */
namespace Aras.Client.Controls
{
	using System.Diagnostics.CodeAnalysis;
	using System.Runtime.InteropServices;

	[ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), Guid("AA0CACA2-1A76-40f2-A45C-A62739A63571")]
	public interface IXmlHttpRequestComIncoming
	{
		void abort();
		[SuppressMessage("Microsoft.Design", "CA1024")]
		string getAllResponseHeaders();
		string getResponseHeader(string bstrHeader);
		[SuppressMessage("Microsoft.Design", "CA1044")]
		object onreadystatechange { set; }
		[SuppressMessage("Microsoft.Design", "CA1054")]
		void open(string bstrMethod, string bstrUrl, object varAsync, [Optional]object bstrUser, [Optional]object bstrPassword);
		int readyState { get; }
		object responseBody { get; }
		object responseStream { get; }
		string responseText { get; }
		object responseXML { get; }
		void send(object varBody);
		void setRequestHeader(string bstrHeader, string bstrValue);
		int status { get; }
		string statusText { get; }
		/// <summary>
		/// Dispose sits on the interface itself, so script callers can reach it by name through
		/// IDispatch.
		/// </summary>
		void Dispose();
	}

	/// <summary>
	/// The values are explicit, so an int 0, 1 or 2 casts straight to Sync, Async or ImaginarySync.
	/// </summary>
	internal enum XmlHttpRequestSendType {Sync=0, Async=1, ImaginarySync=2};
}
