/*
 * Gives COM a factory that builds an XmlHttpRequestDispatcher, wraps it in an
 * XmlHttpRequestComWrapper and returns the wrapper. Any failure is reported and rethrown.
 */
using System;
using System.Runtime.InteropServices;

namespace Aras.Client.Controls
{
	[Guid("11116911-A58E-4d44-AB72-677F27E4D154")]
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
	public class XmlHttpRequestManager : IXmlHttpRequestManagerComIncoming
	{
        public IXmlHttpRequestComIncoming CreateRequest()
		{
		    try
		    {
		        XmlHttpRequest request = null;
		        XmlHttpRequestComWrapper wrappedRequest = null;

		        try
		        {
		            request = new XmlHttpRequestDispatcher();
		            wrappedRequest = new XmlHttpRequestComWrapper(request);

		            wrappedRequest.WrappedObject = request;

		            // Clearing the locals marks that ownership has passed on, so from here the
		            // finally block disposes nothing. An exception before this point disposes
		            // whichever objects were already created. Example: if the wrapper constructor
		            // throws, only the request is disposed.
		            request = null;

		            XmlHttpRequestComWrapper retVal = wrappedRequest;
		            wrappedRequest = null;
		            return retVal;
		        }
		        finally
		        {
		            if (request != null)
		                request.Dispose();

		            if (wrappedRequest != null)
		                wrappedRequest.Dispose();
		        }
		    }
		    catch (Exception ex)
		    {
		        Diagnostics.UnhandledErrorHandler.HandleException(ex);
		        throw;
		    }
		}
	}
}
