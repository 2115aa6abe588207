/*
 * Exposes a CheckUpdateHelper to COM and script callers. Each member forwards to the wrapped
 * helper, reports any exception through UnhandledErrorHandler and then rethrows it, so the COM
 * caller still sees the failure. A script caller passes a JavaScript function to a Begin method,
 * and that function is turned into an AsyncCallback. When the operation finishes, the function
 * receives an IAsyncResultComWrapper, which must be handed back to the matching End method.
 * Dispose releases the helper.
 */
#region Using Directives

using System;

using System.Runtime.InteropServices;
using System.Diagnostics.CodeAnalysis;

using Aras.Diagnostics;
using Aras.Client.Service;
using Aras.IOM;

#endregion

namespace Aras.Client.Controls
{
	[ClassInterface(ClassInterfaceType.None)]
	[ComVisible(true)]
	[Guid("B2D99088-75D8-403e-8497-5EBD12E33C1F")]
	public class CheckUpdateHelperComWrapper : ICheckUpdateHelperComIncoming, IDisposable
	{
		/// <summary>
		/// Created in the constructor and set to null by Dispose, so any member used after Dispose
		/// fails on the null reference.
		/// </summary>
		private CheckUpdateHelper wrapped_object;
		#region ICheckUpdateHelperComIncoming

		public void Initialize(string url, string userAgent)
		{
			try
			{
				// new Uri throws UriFormatException for a relative or malformed string, which is
				// reported and rethrown like any other error.
				wrapped_object.Initialize(new Uri(url), userAgent);
			}
			catch (Exception e)
			{
				// Logged before rethrowing; the bare throw keeps the original stack trace.
				UnhandledErrorHandler.HandleException(e);
				throw;
			}
		}

		#endregion
		#region ICheckUpdateHelperComOutcoming

		public CheckUpdateHelperComWrapper()
		{
			wrapped_object = new CheckUpdateHelper();
		}

		public void RefreshUpdateInfo()
		{
			try
			{
				wrapped_object.RefreshUpdateInfo();
			}
			catch (Exception e)
			{
				UnhandledErrorHandler.HandleException(e);
				throw;
			}
		}
		#endregion

		#region IHelperComWrapper Members

		public void BeginCheckNewUpdates(string info, string key, string iv, [MarshalAs(UnmanagedType.IDispatch)] Object callback, Object state)
		{
			try
			{
				// The script function is only invoked once the helper calls the resulting
				// AsyncCallback.
				AsyncCallback ar_callback = (new JavaScriptFunctionWrapper(callback)).Wrap();

				wrapped_object.BeginCheckNewUpdates(info, key, iv, ar_callback, state);
			}
			catch (Exception e)
			{
				UnhandledErrorHandler.HandleException(e);
				throw;
			}
			
		}

		public ArasXmlDocument EndCheckNewUpdates([MarshalAs(UnmanagedType.IDispatch)] IAsyncResult ar)
		{
			try
			{
				// ar must be the IAsyncResultComWrapper passed to the script callback; any other
				// object makes the cast yield null, and the next line throws, which is reported
				// and rethrown.
				IAsyncResultComWrapper wrap = ar as IAsyncResultComWrapper;
				UpdateInfo updateInfo = wrapped_object.EndCheckNewUpdates(wrap.WrappedAsyncResult);
				ArasXmlDocument res = new ArasXmlDocument();
				// The update content string is parsed as XML, so non-XML content throws here.
				res.LoadXml(updateInfo.content);
				return res;
			}
			catch (Exception e)
			{
				UnhandledErrorHandler.HandleException(e);
				throw;
			}
		}

		/// <summary>
		/// Provide possibility to apply connection from JavaScript
		/// </summary>
		public void SetInnovatorServerConnection([MarshalAs(UnmanagedType.IDispatch)] IServerConnection serverConnection)
		{
			try
			{
				wrapped_object.SetInnovatorServerConnection(serverConnection);
			}
			catch (Exception e)
			{
				UnhandledErrorHandler.HandleException(e);
				throw;
			}
		}
		#endregion

		#region ICheckUpdateHelperComOutcoming

		public void BeginIsNeedCheckUpdates([MarshalAs(UnmanagedType.IDispatch)] Object callback, Object state)
		{
			try
			{
				AsyncCallback ar_callback = (new JavaScriptFunctionWrapper(callback)).Wrap();
				wrapped_object.BeginIsNeedCheckUpdates(ar_callback, state);
			}
			catch (Exception e)
			{
				UnhandledErrorHandler.HandleException(e);
				throw;
			}
		}

		public bool EndIsNeedCheckUpdates([MarshalAs(UnmanagedType.IDispatch)] IAsyncResult ar)
		{
			try
			{
				IAsyncResultComWrapper wrap = ar as IAsyncResultComWrapper;

				// Same unwrapping rule as EndCheckNewUpdates.
				return wrapped_object.EndIsNeedCheckUpdates(wrap.WrappedAsyncResult);
			}
			catch (Exception e)
			{
				UnhandledErrorHandler.HandleException(e);
				throw;
			}
		}

		#endregion

		#region Innovator Properties
		public string InnovatorUpdateInfoKey
		{
			get
			{
				try
				{
					return wrapped_object.InnovatorUpdateInfoKey;
				}
				catch (Exception e)
				{
					UnhandledErrorHandler.HandleException(e);
					throw;
				}
			}
			set
			{
				try
				{
					wrapped_object.InnovatorUpdateInfoKey = value;
				}
				catch (Exception e)
				{
					UnhandledErrorHandler.HandleException(e);
					throw;
				}
			}
		}

		public string InnovatorUpdateInfoIV
		{
			get
			{
				try
				{
					return wrapped_object.InnovatorUpdateInfoIV;
				}
				catch (Exception e)
				{
					UnhandledErrorHandler.HandleException(e);
					throw;
				}
			}
			set
			{
				try
				{
					wrapped_object.InnovatorUpdateInfoIV = value;
				}
				catch (Exception e)
				{
					UnhandledErrorHandler.HandleException(e);
					throw;
				}
			}
		}

		public string InnovatorInfo
		{
			get
			{
				try
				{
					return wrapped_object.InnovatorInfo;
				}
				catch (Exception e)
				{
					UnhandledErrorHandler.HandleException(e);
					throw;
				}
			}
			set
			{
				try
				{
					wrapped_object.InnovatorInfo = value;
				}
				catch (Exception e)
				{
					UnhandledErrorHandler.HandleException(e);
					throw;
				}
			}
		}

		public string InnovatorCoreVersion
		{
			get
			{
				try
				{
					// The version crosses COM as a dotted string such as "1.2.3".
					return wrapped_object.InnovatorCoreVersion.ToString();
				}
				catch (Exception e)
				{
					UnhandledErrorHandler.HandleException(e);
					throw;
				}
			}
			set
			{
				try
				{
					wrapped_object.InnovatorCoreVersion = new System.Version(value);
				}
				catch (Exception e)
				{
					UnhandledErrorHandler.HandleException(e);
					throw;
				}
			}
		}
		#endregion

		protected virtual void Dispose(bool disposing)
		{
			// Nulling the field makes a second Dispose call a no-op.
			if (disposing && wrapped_object != null)
			{
				wrapped_object.Dispose();
				wrapped_object = null;
			}
		}

		public void Dispose()
		{
			try
			{
				Dispose(true);
				GC.SuppressFinalize(this);
			}
			catch (Exception e)
			{
				UnhandledErrorHandler.HandleException(e);
				throw;
			}
		}
	}
}
