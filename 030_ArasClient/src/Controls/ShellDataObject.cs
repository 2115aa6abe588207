/*
 * Drag-and-drop data object that hands files stored on the server to the Windows shell,
 * downloading each one only when the shell asks for its contents. Callers add entries with
 * AddFileInfo and fill the other formats with InitDataObject. Each FileContents request then
 * downloads the next file in list order and returns it as an IStream. The COM GetData routes
 * FileContents to that stream and other formats to GetDataHere on a newly allocated global block.
 * The IAsyncOperation members track the async flags and raise start and stop events around the
 * shell's operation.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Security.Permissions;
using System.Windows.Forms;
using Aras.IOM;
using Aras.Net;
using Aras.Diagnostics;
using Aras.Client.Controls.Drag;

namespace Aras.Client.Controls
{
	[SuppressMessage("Microsoft.Interoperability", "CA1405:ComVisibleTypeBaseTypesShouldBeComVisible")]
	[ClassInterface(ClassInterfaceType.None)]
	[Guid("475CCE5A-815D-40BB-9567-2314A716B0DD")]
	[ComVisible(true)]
	public class ShellDataObject : DataObject, IShellDataObject, System.Runtime.InteropServices.ComTypes.IDataObject, IAsyncOperation
	{
		internal List<DragFileInfo> FileInfoList
		{
			get { return _fileInfoList; }
		}

		/// <summary>
		/// Entries are consumed by position: the n-th FileContents request downloads the n-th file
		/// added here.
		/// </summary>
		public void AddFileInfo(string name, string path, int size)
		{
			try
			{
				var fileInfo = new DragFileInfo(name, path, size);
				FileInfoList.Add(fileInfo);
			}
			catch (Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}
									
		/// <summary>
		/// Fills this object's formats once, in InitDataObject.
		/// </summary>
		readonly DataHelper _dataHelper = new DataHelper();
		readonly List<DragFileInfo> _fileInfoList = new List<DragFileInfo>();

		#region DataObject methods

		[SecurityPermission(SecurityAction.Demand, Flags = SecurityPermissionFlag.UnmanagedCode)]
		void System.Runtime.InteropServices.ComTypes.IDataObject.GetData(ref FORMATETC formatetc, out STGMEDIUM medium)
		{
			bool isFileContentRequest = false;

			// The cfFormat field is a short, so the registered format id is cast before the
			// comparison.
			if (formatetc.cfFormat == (short)DataFormats.GetFormat("FileContents").Id)
				isFileContentRequest = true;

			medium = new STGMEDIUM();

            // Any one supported storage flag is enough. Otherwise the call fails with an HRESULT
            // exception.
            if (GetTymedUseable(formatetc.tymed) == true)
			{
				if (isFileContentRequest)
				{
					medium.tymed = TYMED.TYMED_ISTREAM;
					// Goes through the managed GetData override, which downloads the next file and
					// advances the index.
					IStream iStream = (IStream)GetData("FileContents");

					medium.unionmember = Marshal.GetComInterfaceForObjectInContext(iStream, typeof(IStream));
				}
				else
				{
					medium.tymed = TYMED.TYMED_HGLOBAL;
					// Every other format gets a one-byte global block, which GetDataHere is then
					// asked to fill.
					medium.unionmember = NativeMethods.GlobalAlloc(0x2042u, (UIntPtr)1);
					
					((System.Runtime.InteropServices.ComTypes.IDataObject)this).GetDataHere(ref formatetc, ref medium);
				}
			}
			else
				Marshal.ThrowExceptionForHR(unchecked((int)0x80040069));
		}

		public ShellDataObject()
			: base()
		{
			// Both flags start true, so the shell sees asynchronous mode and an operation in
			// progress before StartOperation is called.
			asynchMode = true;
			inAsyncOperation = true;
		}

		/// <summary>
		/// One-time call isn't included in base because it's one-time
		/// </summary>
		public void InitDataObject()
		{			
			try
			{
				_dataHelper.FillDataObject(this);
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public override object GetData(string format)
		{
			try
			{
				object returnData = base.GetData(format);
				// base.GetData still runs first for FileContents, but its result is replaced by
				// the download.
				if (format == "FileContents")
				{
					// A request past the end of the list throws from the list indexer, and the
					// exception is reported and rethrown.
					returnData = DownloadFile(_currentFileIndex);
					_currentFileIndex++;
					SetData("InShellDragLoop", 0);
				}
				return returnData;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		[SuppressMessage("Microsoft.Performance", "CA1804:RemoveUnusedLocals", MessageId = "stream")]
		[SuppressMessage("Microsoft.Reliability", "CA2000:Dispose objects before losing scope")]
		private IStream DownloadFile(int index)
		{
			DragFileInfo dragFileInfo = _fileInfoList[index];
			// Relies on InnovatorUser.Current having received a connection through Init. The URL
			// requested carries a security token.
			string fileUrl = InnovatorUser.Current.ISConnection.getFileUrl(dragFileInfo.FileID, UrlType.SecurityToken);
			Uri fileUri = new Uri(fileUrl);
			ICookieContainerProvider cookieContainerProvider = CookieContainerProviderFactory.GetContextBasedCookieContainerProvider(fileUri);
			WebRequest request = ApplicationRequestProvider.Instance.GetWebRequest(fileUri, cookieContainerProvider);
			WebResponse response = request.GetResponse();
			Stream stream = response.GetResponseStream();

			// The response stream is wrapped and returned without being read or closed here.
			GridFileStream gridFileStream = new GridFileStream(stream);
			return gridFileStream;
		}

		private static readonly TYMED[] ALLOWED_TYMEDS = new TYMED[] { TYMED.TYMED_ENHMF, TYMED.TYMED_GDI, TYMED.TYMED_HGLOBAL, TYMED.TYMED_ISTREAM, TYMED.TYMED_MFPICT };

		/// <summary>
		/// Example: TYMED_HGLOBAL | TYMED_FILE passes because the HGLOBAL bit is in the list, while
		/// TYMED_FILE alone fails.
		/// </summary>
		private static bool GetTymedUseable(TYMED tymed)
		{
			for (int i = 0; i < ALLOWED_TYMEDS.Length; ++i)
			{
				if ((tymed & ALLOWED_TYMEDS[i]) != 0)
				{
					return true;
				}
			}
			return false;
		}
		#endregion		

		#region Public part of IAsyncOperation

		protected const int sOK = 0;
		protected const int sFALSE = 1;

		/// <summary>
		/// Index of the next file to download. It starts at 0 and only ever increases.
		/// </summary>
		int _currentFileIndex;

		public virtual int SetAsyncMode(bool DoOpAsync)
		{
			try
			{
				asynchMode = DoOpAsync;
				return sOK;
			}
			catch (Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public virtual int GetAsyncMode(out bool IsOpAsync)
		{
			try
			{
				IsOpAsync = asynchMode;
				return sOK;
			}
			catch (Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public virtual int StartOperation(IBindCtx bcReserved)
		{
			try
			{
				inAsyncOperation = true;
				OnStartAsynchOperation();
				return sOK;
			}
			catch (Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public virtual int InOperation(out bool InAsyncOp)
		{
			try
			{
				InAsyncOp = inAsyncOperation;
				return sOK;
			}
			catch (Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public virtual int EndOperation(int hResult, IBindCtx bcReserved, DragDropEffects Effects)
		{
			try
			{
				// The flag is cleared before StopAsynchOperation is raised, so handlers see the
				// operation as finished.
				inAsyncOperation = false;
				OnStopAsynchOperation();
				return sOK;
			}
			catch (Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}
		#endregion

		#region IAsyncOperation Members

		public event EventHandler StartAsynchOperation;

		public event EventHandler StopAsynchOperation;

		protected void OnStartAsynchOperation()
		{
			if (StartAsynchOperation != null)
				StartAsynchOperation(this, new EventArgs());
		}

		protected void OnStopAsynchOperation()
		{
			if (StopAsynchOperation != null)
				StopAsynchOperation(this, new EventArgs());
		}
		#endregion

		#region Privates

		private bool asynchMode;
		private bool inAsyncOperation;
		#endregion
	}
}
