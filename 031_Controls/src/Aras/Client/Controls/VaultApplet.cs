/*
 * Exposes a Windows Forms control to COM so that script on a web page can work with local files
 * and move them to and from HTTP servers. Callers first set shared state through setters: the
 * working directory, URL, local file name, headers or cookies, and file lists. The send and
 * download methods then read that state and pass the client data list to FileUpload and
 * FileDownload. Most public methods return false or an empty value on expected failures and leave
 * the reason in lastError. Unexpected exceptions go to UnhandledErrorHandler and are rethrown.
 * Writes first pass CheckPM_IOCompatibility, which can reject paths when the host runs in
 * protected mode.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Threading;
using System.Security.Permissions;
using System.IO;
using System.Text;
using Microsoft.Win32;
using System.ComponentModel;
using Aras.Diagnostics;
using Aras.Utils;
using Aras.Net;
using System.ComponentModel.Design;
using System.Net;

namespace Aras.Client.Controls
{
	[ClassInterface(ClassInterfaceType.None)]
	[ComVisible(true)]
	[ComSourceInterfaces(typeof(IVaultComEvents))]
	[Guid("07FDDA8E-B1C9-4550-A39F-47BFF0B66A48")]
	public partial class VaultApplet : UserControl, IVaultComIncoming
	{
	#region Private Members
		/// <summary>
		/// Folder that relative names are joined to by SetFileName, SendFile(String), DownloadFile
		/// and DownloadFiles. It is set by SetWorkingDir, SelectFile, SetFileName and Init, so
		/// whether it ends with a separator depends on which of them set it last.
		/// </summary>
		String workingDir=null;
		/// <summary>
		/// Name joined to workingDir by DownloadFile and SendFile(String); while it is null or
		/// empty, both return false before any network call.
		/// </summary>
		String localFileName=null;
		/// <summary>
		/// Set from DocumentBase in Init and replaced by SetURL; GetURL is its only reader.
		/// </summary>
		Uri url = null;
		/// <summary>
		/// Collects one "Server Error" entry per failed download; nothing here clears it, so
		/// entries pile up across calls.
		/// </summary>
		String downloadReport = null;
		/// <summary>
		/// Server reply from the last upload that stored one, returned by GetResponse.
		/// </summary>
		String response = null;
		/// <summary>
		/// At most one reader and one writer are held at a time; each open method calls FileClose
		/// first, so opening another file releases the previous one.
		/// </summary>
		StreamReader fileIn = null;
		StreamWriter fileOut = null;
		/// <summary>
		/// Reason behind the latest false or empty result; it is overwritten but never reset, so
		/// after a success it may still describe an earlier call.
		/// </summary>
		String lastError = "";
		/// <summary>
		/// Name lookup for headers added through SetClientData only; GetClientData reads it.
		/// </summary>
		Hashtable headersHash = new Hashtable();
		/// <summary>
		/// Ordered headers and cookies passed to every upload and download request.
		/// </summary>
		List<IClientData> clientData = new List<IClientData>();
		/// <summary>
		/// Maps caller-chosen file IDs to local paths for SendFiles; adding an existing ID replaces
		/// its path.
		/// </summary>
		Hashtable fileList = new Hashtable();
		/// <summary>
		/// Maps each download URL to the name it is saved under in workingDir; keys are unique, so
		/// a URL can be queued only once.
		/// </summary>
		Dictionary<string, string> downloadFileList = new Dictionary<string, string>(10);
		/// <summary>
		/// Form field name the private SendFile(string, Uri) passes for the file part of the
		/// upload.
		/// </summary>
		String fileFieldName = "vault_file";
	#endregion

	#region Internal Members
		/// <summary>
		/// Page base address as text; while empty, DocumentBase falls back to the loopback address.
		/// </summary>
		internal String TempDocumentBaseVar = "";
	#endregion

	#region Private Event Handlers

		OnLoadHandler onLoadHandler;

		public Uri DocumentBase
		{
			get
			{
				if (TempDocumentBaseVar == "")
				{
					return new Uri("http://127.0.0.1");
				}
				return new Uri(TempDocumentBaseVar);
			}
		}

		/// <summary>
		/// The dialog is owned by the window in front rather than by this control, so the modal
		/// dialog belongs to that window. The wrapper only carries the handle and is dropped once
		/// the dialog closes.
		/// </summary>
		private DialogResult ShowDialog(CommonDialog dialog)
		{
			IntPtr hWnd = NativeMethods.GetForegroundWindow();
			IWin32Window parent = new WindowWrapper(hWnd);
			DialogResult dialogResult = dialog.ShowDialog(parent);
			parent = null;
			return dialogResult;
		}

		#region Methods and events that are not in the interface.  Used one time only
		/// <summary>
		/// Both accessors use a compare-and-swap loop. Each builds a new delegate from the value it
		/// read and publishes it only if the field still holds that value, retrying otherwise, so
		/// concurrent subscribe and unsubscribe calls are not lost and no lock is taken.
		/// </summary>
		event OnLoadHandler Onload
		{
			add
			{
				OnLoadHandler tmp = onLoadHandler;
				OnLoadHandler oldValue;
				do
				{
					oldValue = tmp;
					OnLoadHandler newValue = (OnLoadHandler)System.Delegate.Combine(oldValue, value);
					tmp = System.Threading.Interlocked.CompareExchange(ref onLoadHandler, newValue, oldValue);
				}
				while ((tmp != oldValue));
			}
			remove
			{
				OnLoadHandler tmp = onLoadHandler;
				OnLoadHandler oldValue;
				do
				{
					oldValue = tmp;
					OnLoadHandler newValue = (OnLoadHandler)System.Delegate.Remove(oldValue, value);
					tmp = System.Threading.Interlocked.CompareExchange(ref onLoadHandler, newValue, oldValue);
				}
				while ((tmp != oldValue));
			}
		}
		#endregion
		
		#endregion

		#region public methods
		/// <summary>
		/// Runs once before the type is first used. It hooks thread exception handling and enables
		/// visual styles for the dialogs shown later. The Uri built from an escaped space is
		/// discarded, and an ArgumentException from building it is ignored.
		/// </summary>
		static VaultApplet()
		{
			UnhandledErrorHandler.AttachThreadExceptionHandler();
            Application.EnableVisualStyles();

            try
            {
                Uri test = new Uri("http://a.com/a%20a.txt");
            }
            catch (ArgumentException)
            {
            }
		}

		/// <summary>
		/// Init runs before any subscriber, so subscribers already see url and workingDir set. The
		/// Assert stops an unmanaged-code demand from the handler's work at this frame, even when
		/// callers further up lack that permission, and lasts until this method returns.
		/// </summary>
		protected override void OnLoad(EventArgs e)
		{
			base.OnLoad(e);
			Init();
			if (onLoadHandler != null)
			{
				//if we have control on IE6 we have all demands already
				SecurityPermission cod = new SecurityPermission(SecurityPermissionFlag.UnmanagedCode);
				cod.Assert();
				onLoadHandler();
			}
		}

		/// <summary>
		/// The getters below just return stored state; like every public entry point, they route
		/// any failure through UnhandledErrorHandler before it reaches the COM caller.
		/// </summary>
		public String GetLastError()
		{
			try
			{
				return lastError;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		/// <summary>
		/// Returns the value of the OS environment variable, or null when it is not defined.
		/// </summary>
		public String GetOS()
		{
			try
			{
				return Environment.GetEnvironmentVariable("OS");
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public String GetDownloadReport()
		{
			try
			{
				return downloadReport;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public void SetFileFieldName(String value)
		{
			try
			{
				fileFieldName = value;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public String GetFileFieldName()
		{
			try
			{
				return fileFieldName;   
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		/// <summary>
		/// Calls StopDownload and then FileClose, which releases any file opened through
		/// FileOpenRead, FileOpenWrite or FileOpenAppend.
		/// </summary>
		public void Stop() 
		{
			try
			{
				StopDownload();   
				FileClose();   
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public void SetClientData(String name, String value)
		{
			try
			{
				IClientData header = new HeaderClientData(name, value);
				// The header goes into both collections: the list is what requests send, and the
				// table lets GetClientData find it by name. Setting the same name twice adds two
				// headers to the list, while the table keeps only the later one.
				clientData.Add(header);
				headersHash[name] = header;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		//clientDataType has values "Cookie" or "Header"
		public void SetPolyClientData(String name, String value, String clientDataType)
		{
			try
			{
				// Entries added here go only into clientData, so GetClientData cannot return them.
				// Matching is exact and case-sensitive; any other type string throws
				// ArgumentException, which is reported and rethrown.
				switch (clientDataType)
				{
					case "Cookie":
						clientData.Add(new CookieClientData(name, value));
						break;
					case "Header":
						clientData.Add(new HeaderClientData(name, value));
						break;
					default:
						throw new ArgumentException("Argument not specified", "clientDataType");
				}   
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public String GetClientData(String name)
		{
			try
			{
				// For a name never passed to SetClientData the lookup yields null, and reading
				// Value throws NullReferenceException, which is reported and rethrown.
				HeaderClientData header = headersHash[name] as HeaderClientData;
				return header.Value;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		//Clears all headers added using SetClientData method//
		public void ClearClientData()
		{
			try
			{
				// Also drops cookies and headers added through SetPolyClientData, since all of
				// them share clientData.
				headersHash.Clear();
				clientData.Clear();
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public bool SetWorkingDir(String dir)
		{
			try
			{
				if (dir == null || dir.Length == 0)
				{
					lastError = "File does not exist";
					return false;
				}
				// The added separator makes FileInfo treat the text as a folder and keep the
				// separator in FullName. For example, "C:\temp" is stored in workingDir as
				// "C:\temp\".
				if (!dir.EndsWith(Path.DirectorySeparatorChar.ToString()))
				{
					dir += Path.DirectorySeparatorChar;
				}

				FileInfo myDir;
				try
				{
					myDir = new FileInfo(dir);
				}
				catch(Exception e)
				// if dir has invalid characters, we cannot init FileInfo object
				{
					lastError = "Exception during the directory initialization: " + e.Message;
					return false;
				}
				if (Directory.Exists(myDir.FullName))
				{
					// A rejected folder makes the protected-mode check throw rather than return
					// false, so the call is reported and rethrown. The Assert grants full file
					// access to the folder only until this method returns.
					CheckPM_IOCompatibility(myDir.FullName);
					//permission for dir	
					FileIOPermission perm = new FileIOPermission(FileIOPermissionAccess.AllAccess, dir);
					perm.Assert();
					workingDir = myDir.FullName;
					return true;
				}
				else
				{
					lastError = "Directory does not exist";
				}
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
			return false;
		}

		public String GetWorkingDir()
		{
			try
			{
				return workingDir;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		// Version 1.0b
		public bool SetFileName(String filename)
		{
			try
			{
				if (filename == null || filename.Length == 0)
				{
					lastError = "Filename is empty";
					return false;
				}
			
				FileInfo tmpwd=new FileInfo(workingDir);
				// Example: with workingDir "C:\w" and filename "sub\a.txt", the format inserts a
				// backslash and path becomes "C:\w\sub\a.txt". When workingDir already ends with a
				// separator, the two parts are simply joined.
				string format = tmpwd.FullName.EndsWith(Path.DirectorySeparatorChar.ToString()) ? "{0}{1}" : @"{0}\{1}";
				string path = string.Format(format, tmpwd.FullName, filename);

				//permission for file	
				FileIOPermission perm = new FileIOPermission(FileIOPermissionAccess.AllAccess, path);
				perm.Assert();

				// must be full path
				FileInfo myFullPath = new FileInfo(path);
			
				// When the file exists, the folder part of filename is appended to workingDir, so
				// in the example workingDir becomes "C:\w\sub"; a bare name leaves it unchanged. A
				// missing file falls through to false without setting lastError.
				if (File.Exists(myFullPath.FullName) && !(Directory.Exists(myFullPath.FullName)))
				{
					//change WorkingDir
					int tmpPos = filename.LastIndexOf(Path.DirectorySeparatorChar.ToString());
					if(tmpPos!=-1)
					{
						workingDir=workingDir+Path.DirectorySeparatorChar.ToString()+filename.Substring(0,tmpPos);
					}
					return true;
				}
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
			return false;
		}

		public void SetLocalFileName(String filename)
		{
			try
			{
				// Stored without checks; DownloadFile and SendFile(String) reject a null or empty
				// name later.
				localFileName = filename;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public String SelectFile()
		{
			try
			{
				string selectedFileName = "";
				using(FileDialog openDialog = new OpenFileDialog())
				{
					if (workingDir.Length > 0)
					{
						openDialog.InitialDirectory = workingDir;
					}
					
					// Cancelling leaves the result as the empty string, while a failed path check
					// gives null, so callers can tell the two cases apart.
					if (ShowDialog(openDialog) == DialogResult.OK)
					{
						if (openDialog.FileName == null)
						{
							selectedFileName = null;
						}
						else if (SetAbsolutePath(openDialog.FileName))
						{
							// SetAbsolutePath has just made the chosen file's folder the new
							// workingDir.
							selectedFileName = openDialog.FileName;
						}
						else
						{
							selectedFileName = null;
						}
					}
				}
				return (selectedFileName);
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		//shows standard browse for folder dialog
		public String SelectFolder(string startFolder)
		{
			try
			{
				string selectedFolder = null;

				using(FolderBrowserDialog folderDlg = new FolderBrowserDialog())
				{
					folderDlg.SelectedPath = startFolder;
					// Cancelling returns null.
					if (ShowDialog(folderDlg) == DialogResult.OK)
					{
						selectedFolder = folderDlg.SelectedPath;
					}
				}

				return selectedFolder;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		//shows standard save dialog
		//if initialPath parameter is empty, standard save file dialog is shown
		//if initialPath is not empty, initial directory and file name are set from initialPath parameter
		//if string in initialPath parameter ends with "\" it is considered as directory
		//initialPath example: "c:\temp\some.xml"
		//initialPath example: "c:\temp\"
		//if dialogTitle is not empty, it will be shown as dialog caption
		public String SelectSavePath(string initialPath,string dialogTitle)
		{
			try
			{
				string selectedPath = null;
				using(SaveFileDialog saveDialog = new SaveFileDialog())
				{
					string filter = "";

					if (dialogTitle != string.Empty)
					{
						saveDialog.Title = dialogTitle;
					}

					if (initialPath != string.Empty)
					{
						// Example: "c:\temp\some.xml" gives FileName "some.xml", InitialDirectory
						// "c:\temp" and the filter "*.xml|*.xml|All files (*.*)|*.*". For
						// "c:\temp\" the file name and extension are empty, so only the all-files
						// entry is offered.
						string extension = Path.GetExtension(initialPath);
						saveDialog.FileName = Path.GetFileName(initialPath);
						saveDialog.InitialDirectory = Path.GetDirectoryName(initialPath);

						if (extension != string.Empty)
						{
							saveDialog.DefaultExt = extension;
							// A filter is a list of description|pattern pairs, so the pattern
							// appears twice, and the trailing bar joins this pair to the all-files
							// pair.
							filter += String.Format("*{0}|*{0}|", extension);
						}
					}

					filter += "All files (*.*)|*.*";
					saveDialog.Filter = filter;
					saveDialog.OverwritePrompt = true;

					if (ShowDialog(saveDialog) == DialogResult.OK)
					{
						selectedPath = saveDialog.FileName;
					}
				}

				return selectedPath;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public void ClearFileList()
		{
			try
			{
				fileList.Clear();
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		// file list will be used by SendFiles() method
		public bool AddFileToList(String fileID, String filename)
		{
			try
			{
				if (filename == null || filename.Length == 0)
				{
					lastError = "Filename is empty";
					return false;
				}
				// Only existence is checked; the path is stored exactly as given, not as its full
				// name, and SendFiles reads it when the upload runs.
				FileInfo myFullPath = new FileInfo (filename);

				if (File.Exists(myFullPath.FullName))
				{
					fileList[fileID] = filename;
					return true;
				}
				lastError = "File does not exist";
				return false;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public bool FileOpenRead(String filename)//filename parameter always absolyte path 
		{
			try
			{
				//Close previously opened file, if any
				FileClose();
			
				// Unlike the write methods, reading skips the protected-mode check. A file that
				// exists but cannot be opened returns false and leaves lastError unchanged.
				FileIOPermission perm = new FileIOPermission(FileIOPermissionAccess.AllAccess, filename);
				perm.Assert();

				FileInfo myFullPath = new FileInfo(filename);

				if (File.Exists(myFullPath.FullName))
				{
					try
					{
						fileIn = new StreamReader(myFullPath.FullName);
						return true;
					}
					catch(Exception)
					{
						return false;
					}
				}
				else
				{
					lastError = "File does not exist";
					return false;
				}
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public bool FileOpenWrite(String filename)//filename parameter ALWAYS absolute path 
		{
			try
			{
				// The check runs before FileClose, so when a path is rejected the exception is
				// thrown and any previously open file stays open.
				CheckPM_IOCompatibility(filename);
				//Close previously opened file, if any
				FileClose();
			
				// We always accept absolute path (no relative)	
				FileIOPermission perm = new FileIOPermission(FileIOPermissionAccess.AllAccess, filename);
				perm.Assert();
				FileInfo myFullPath = new FileInfo(filename);
				// Only an existing file without the read-only attribute is opened. The
				// StreamWriter is created without append, so the file's contents are replaced. A
				// read-only file gets the same "File does not exist" message as a missing one.
				if (File.Exists(myFullPath.FullName) && FileCanWrite(myFullPath))
				{	
					try
					{
						fileOut = new StreamWriter(myFullPath.FullName);
					}
					catch(Exception)
					{
						return false;
					}
					return true;
				}
				else
				{
					lastError = "File does not exist";
					return false;
				}
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		//Client scripting: work with arbitrary files located on the client machine
		public bool FileExists(string fileName)
		{
			try
			{
				FileInfo finfo = new FileInfo(fileName);
				return finfo.Exists;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public bool DirectoryExists(string path)
		{
			try
			{
				DirectoryInfo dinfo = new DirectoryInfo(path);
				return dinfo.Exists;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		/// <summary>
		/// Unlike the other public methods, this one has no reporting wrapper. A file yields its
		/// folder, a folder yields its parent, and a root folder or a missing path yields null.
		/// </summary>
		public string GetParentDir(string path)
		{
			if (File.Exists(path))
			{
				FileInfo finfo = new FileInfo(path);
				return finfo.DirectoryName;
			}
			else if (Directory.Exists(path))
			{
				DirectoryInfo dinfo = new DirectoryInfo(path);
				if (dinfo.Parent != null)
					return dinfo.Parent.FullName;
			}
			return null;
		}

		public bool FileOpenAppend(String filename, [Optional]Object encoding)
		{
			try
			{
				CheckPM_IOCompatibility(filename);
				//Close previously opened file, if any
				FileClose();
			
				// We always accept absolute path (no relative)	
				FileIOPermission perm = new FileIOPermission(FileIOPermissionAccess.AllAccess, filename);
				perm.Assert();
				FileInfo myFullPath = new FileInfo(filename);
				if (File.Exists(myFullPath.FullName) && !(Directory.Exists(myFullPath.FullName)) && FileCanWrite(myFullPath))
				{	
					// The file is opened for appending with the requested encoding; when the
					// encoding argument is omitted, getEncodingFromObject falls back to UTF-8.
					Encoding encodingObj=getEncodingFromObject(encoding);
					try
					{
						fileOut = new StreamWriter(filename, true, encodingObj);
					}
					catch(Exception)
					{
						return false;				
					}
					return true;
				}
				else
				{
					lastError = "File does not exist";
					return false;
				}
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}
	
		public void FileWriteLine(String s)
		{
			try
			{
				// When no file is open for writing, including after a failed FileOpenWrite or
				// FileOpenAppend, the line is dropped without an error.
				if (fileOut != null)
				{
					fileOut.WriteLine(s);
				}	
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}
		public void FileClose()
		{
			try
			{
				// Each stream is set to null after closing, so calling again, as each open method
				// does first, does nothing more.
				if (fileIn != null)
				{
					fileIn.Close();
					fileIn = null;
				}
				if (fileOut != null)
				{
					fileOut.Close();
					fileOut = null;
				}
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}
		public bool FileCreate(String filename)
		{
			try
			{
				CheckPM_IOCompatibility(filename);
				// We always accept absolute path (no relative)	
				//permition for file

				FileIOPermission perm = new FileIOPermission(FileIOPermissionAccess.AllAccess, filename);
				perm.Assert();
				FileInfo myFullPath = new FileInfo(filename);
				// An existing file is left untouched and still counts as success; otherwise an
				// empty file is created.
				if (!File.Exists(myFullPath.FullName))
				{
					try
					{
						using (FileStream fileTemp = File.Create(filename))
						{
							fileTemp.Flush();
						}
					}
					catch(Exception)
					{
						lastError = "Cannot create file, please check the filename:"+filename;
						return false;
					}
				}
				return true;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}
		// Version 1.0	
		//The root for dialog is always workingDir,specified on SetWorkingDir method call
		//returns absolute path for the created file or "", if the file was not created
		public String FileCreateWithSaveAsDialog(String fname_prefix,String fname_extension)
		{
			try
			{
				string filename;
				string wd = GetWorkingDir();
				if(!Directory.Exists(wd))
				{
					// A working directory that is null or missing falls back to the root of the
					// current drive, which is the full name of "\".
					wd=(new FileInfo("\\")).FullName;
				}
				// Ensures a trailing backslash so the prefix and counter can be appended directly.
				if(wd.Length > 0 && wd[wd.Length-1]!='\\')
				{
					wd += '\\';
				}
				if(fname_prefix == null)
				{
					throw new ArgumentException("parameter must have string type" , "fname_prefix");
				}
				if(fname_extension == null)
				{
					throw new ArgumentException("parameter must have string type" , "fname_extension");
				}
				//generation of the new validate for this dir file name
				//with prefix given (fname_prefix)
				int i = 0;
				bool fileExists = true;
				// Counts up from 1 to the first free name. For example, with prefix "doc" and
				// extension "txt", if doc1.txt and doc2.txt exist then i ends at 3 and doc3.txt is
				// suggested.
				while(fileExists)
				{
					i++;
					filename = wd+fname_prefix+i.ToString()+"."+fname_extension;
					fileExists = File.Exists(filename);
				}
				string fname_series="";
				// The default value of the extension's registry key names a file type, and that
				// type's own default value labels the dialog filter. A label D gives "D
				// (*.txt)|*.txt"; with no registered extension the label is empty.
				RegistryKey classKey = Registry.ClassesRoot.OpenSubKey("."+fname_extension);
				if(classKey != null)
				{
					string progId = (string)classKey.GetValue("");
					if(progId != null)
					{
						classKey = Registry.ClassesRoot.OpenSubKey(progId);
						fname_series = (string)classKey.GetValue("");
					}
					else
					{
						fname_series="";
					}
				}
				string fileNameToCreate;
				using(SaveFileDialog s = new SaveFileDialog())
				{
					s.Filter=fname_series+" (*."+fname_extension+")|*."+fname_extension;
					s.InitialDirectory=wd;
					s.FileName=fname_prefix+i.ToString()+"."+fname_extension;

					// Cancelling returns "" and creates nothing.
					if (ShowDialog(s) != DialogResult.OK)
					{
						return "";
					}
					fileNameToCreate = s.FileName;
				}
				CheckPM_IOCompatibility(fileNameToCreate);
				//if file exits - delete first
				if(File.Exists(fileNameToCreate))
				{
					// The user may pick an existing file in the dialog. It is deleted first
					// because FileCreate leaves existing files alone, and the caller expects a new
					// empty file.
					DeleteFile(fileNameToCreate);
				}
				//create a file in the given dir
				if(FileCreate(fileNameToCreate))
				{
					return fileNameToCreate;
				}
				else
				{
					return "";
				}
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public int GetFileSize(string fileName)
		{
			try
			{
				// The size from EasyFileInfo is narrowed to int to fit the COM return type.
				return (int)EasyFileInfo.GetFileSize(fileName);
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public string GetFileChecksum(string fileName)
		{
			try
			{
				return EasyFileInfo.GetFileChecksum(fileName);
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public bool DeleteFile(String file)//absolute path
		{
			try
			{
				CheckPM_IOCompatibility(file);
				FileInfo myFullPath = new FileInfo(file);
				// A missing file is turned into false here, since File.Delete itself does not
				// report a missing file.
				if (!File.Exists(myFullPath.FullName))
				{
					lastError = "File "+file+" does not exist";
					return false;
				}
				File.Delete(myFullPath.FullName);
				return true;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public bool SetURL(String strUrl)
		{
			try
			{
				// Only format and null errors become a false return; any other exception reaches
				// the outer handler.
				try
				{
					url = new Uri(strUrl);
					return true;
				}
				catch (UriFormatException ex)
				{
					lastError = ex.Message;
					return false;
				}
				catch (ArgumentNullException ex)
				{
					lastError = ex.Message;
					return false;
				}
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public String GetURL()
		{
			try
			{
				// If url is still null because Init has not run, ToString throws, and the error is
				// reported and rethrown.
				return url.ToString();
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public bool MkDir(String dir)//Create the DIRECTORY
		{
			try
			{			
				// CreateDirectory also builds any missing parent folders and succeeds when the
				// folder already exists.
				return VaultApplet.CreateNewFolder(dir);
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}


		//Adds a file to the download list//
		public bool AddFileToDownloadList(string fileUrl, string displayName)
		{
			try
			{
				// Both values must be non-empty. Checking ContainsKey first keeps Add from
				// throwing on a repeated URL, which is turned into false with a message instead.
				if(!(String.IsNullOrEmpty(fileUrl) || String.IsNullOrEmpty(displayName)))
				{
					if (!downloadFileList.ContainsKey(fileUrl))
					{
						downloadFileList.Add(fileUrl, displayName);
						return true;
					}
					lastError = "File with name:" + displayName + " allready exists in download list.";
				}
				else
				{
					lastError = "FileUrl and DisplayName values should not be empty.";
				}
				return false;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public void ClearDownloadList()
		{
			try
			{
				downloadFileList.Clear();
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		// Version 1.0
		public bool DownloadFile(String strUrl)// Downloads the file from URL and stores it in the file specified with SetLocalFileName
		{
			try
			{
				if (string.IsNullOrEmpty(localFileName))
				{
					lastError = "Client Error: File name isn't specified.";
					return false;
				}
				if (string.IsNullOrEmpty(strUrl))
				{
					lastError = "Client Error: URL isn't specified.";
					return false;
				}

				CheckPM_IOCompatibility(workingDir);
				// Path.Combine returns localFileName unchanged when it is rooted, so an absolute
				// name is not placed under workingDir.
				string localFilePath = Path.Combine(workingDir, localFileName);

				Uri uri;
				try
				{
					uri = new Uri(strUrl);
					// Only web and IO failures become false plus a report entry. Any other
					// exception, such as a malformed URL, reaches the outer handler and is
					// rethrown.
					FileDownload.DownloadFile(uri, localFilePath, clientData, null);
				}
				catch (WebException ex)
				{
					lastError = ex.Message;
					this.downloadReport += "Server Error: " + lastError + "\n\n";
					return false;
				}
				catch (IOException ex)
				{
					lastError = ex.Message;
					this.downloadReport += "Server Error: " + lastError + "\n\n";
					return false;
				}
				return true;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		//Downloads all files of the download list//
		public bool DownloadFiles()
		{
			try
			{
				if (downloadFileList.Count > 0)
				{
					CheckPM_IOCompatibility(workingDir);
					// Files are fetched in the dictionary's enumeration order. The first failure
					// returns false and leaves the files already downloaded in place, and an empty
					// list returns true at once.
					foreach (KeyValuePair<string, string> pair in downloadFileList)
					{
						String downloadUrl = pair.Key;
						String localFilePath = Path.Combine(workingDir, pair.Value);

						try
						{
							Uri uri = new Uri(downloadUrl);
							FileDownload.DownloadFile(uri, localFilePath, clientData, null);
						}
						catch (WebException ex)
						{
							lastError = ex.Message;
							this.downloadReport += "Server Error: " + lastError + "\n\n";
							return false;
						}
						catch (IOException ex)
						{
							lastError = ex.Message;
							this.downloadReport += "Server Error: " + lastError + "\n\n";
							return false;
						}
					}
				}
				return true;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public bool SendFile(String strUrl)
		{
			try
			{
				if (string.IsNullOrEmpty(localFileName))
				{
					lastError = "Client Error: File name isn't specified";
					return false;
				}

				if (string.IsNullOrEmpty(strUrl))
				{
					lastError = "Client Error: URL isn't specified";
					return false;
				}

				CheckPM_IOCompatibility(workingDir);
				string localFilePath = Path.Combine(workingDir, localFileName);

				FileUpload fileUpload;
				try
				{
					// This overload uses workingDir and localFileName and stores no server reply,
					// so GetResponse keeps its earlier value.
					fileUpload = new FileUpload(new Uri(strUrl));
					fileUpload.UploadFile(localFilePath, clientData, null);
				}
				catch (WebException ex)
				{
					lastError = ex.Message;
					return false;
				}
				catch (IOException ex)
				{
					lastError = ex.Message;
					return false;
				}
				return true;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public bool SendFile(String fileName, String strUrl)
		{
			try
			{
				if (fileName == null || fileName.Length == 0)
				{
					lastError = "File name isn't specified";
					return false;
				}

				if (strUrl == null || strUrl.Length == 0)
				{
					lastError = "URL isn't specified";
					return false;
				}

				Uri destinationUrl;
				try
				{
					// Any URI error becomes a false return here, whereas SendFile(String) lets a
					// malformed URL reach the outer handler.
					destinationUrl = new Uri(strUrl);
				}
				catch (Exception ex)
				{
					lastError = ex.Message;
					return false;
				}

				// The path is passed exactly as given, without joining it to workingDir.
				return SendFile(fileName, destinationUrl);
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public bool SendFiles(String strUrl)
		{
			try
			{
				// Cleared first, so GetResponse does not return an earlier reply after this call
				// fails.
				response = "";

				Uri destinationUrl = null;
				try
				{
					destinationUrl = new Uri(strUrl);
				}
				catch (UriFormatException ex)
				{
					lastError = ex.Message;
					return false;
				}

				FileUpload fileUpload;
				try
				{
					fileUpload = new FileUpload(destinationUrl);
					// All entries of fileList go to a single UploadFiles call together with
					// clientData; any failure becomes false with its message.
					response = fileUpload.UploadFiles(fileList, clientData);
					return true;	
				}
				catch (Exception e)
				{
					lastError = e.Message;
					return false;
				}
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		/// <summary>
		/// Every exception becomes a false return here, so the public overload's outer handler only
		/// sees errors from its own argument checks.
		/// </summary>
		private bool SendFile(string fileName, Uri url)
		{
			try
			{
				FileUpload fileUpload = new FileUpload(url);
				response = fileUpload.UploadFile(fileName, GetFileFieldName(), clientData);
				return true;
			}
			catch (Exception e)
			{
				lastError = e.Message;
				return false;
			}
		}

		public String ReadText(String fname, [Optional]Object encoding)
		{
			try
			{
				String fileContent = "";
				try
				{
					Encoding encodingObj=getEncodingFromObject(encoding);
					using (StreamReader stream = new StreamReader(fname, encodingObj))
					{
						fileContent = stream.ReadToEnd();
					}
				}
				catch (Exception ex)
				{
					// A read error is stored in lastError and "" is returned, which is the same
					// result an empty file gives.
					lastError = ex.Message;
				}

				return fileContent;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		// Read the contents of file, returning base-64 encoded Unicode string.
		// This method allows Innovator client to read an arbitrary binary file
		public String ReadBase64(String fname, [Optional] int offset, [Optional] int count)
		{
			try
			{
				if (FileExists(fname))
				{
					string result = "";
					using (FileStream fs = new FileStream(fname, FileMode.Open, FileAccess.Read))
					{
						fs.Seek(offset, SeekOrigin.Begin);
						// A count of 0, which is also the value when the argument is omitted,
						// means read to the end. For example, a 100-byte file read from offset 40
						// gives a count of 60.
						count = (int)(count == 0 ? fs.Length - offset : count);
						byte[] buffer = new byte[count];
						int numRead = fs.Read(buffer, 0, count);
						// A read that returns no bytes leaves the result as the empty string.
						if (numRead != 0)
							result = Convert.ToBase64String(buffer, 0, buffer.Length);
						return result;
					}
				}
				else
				{
					lastError = "File not found: " + fname;
					return "";
				}
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public bool WriteText(String fname, String text, [Optional]Object encoding)
		{
			try
			{
				CheckPM_IOCompatibility(fname);
				try
				{
					Encoding encodingObj=getEncodingFromObject(encoding);
					// Append is false, so an existing file is replaced and a missing one is
					// created.
					using (StreamWriter stream = new StreamWriter(fname, false, encodingObj))
					{
						stream.Write(text);
					}
				}
				catch (Exception ex)
				{
					lastError = ex.Message;
					return false;
				}
				return true;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public String GetResponse()
		{
			try
			{
				return response;
			}
			catch(Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		/// <summary>
		/// Download the file and save it the the given directory. Then launch it if it has been specified.
		/// </summary>
		/// <param name="downloadFromUrl">target document url</param>
		/// <param name="saveToDir">where the file is to be saved</param>
		/// <param name="openFileAfterDownload">open file after downloading?</param>
		public void DownloadFileAndExecute(String downloadFromUrl, String saveToDir, bool openFileAfterDownload)
		{
			try
			{
				// The argument checks throw before the inner try, so they are reported and
				// rethrown instead of shown in a message box.
				if (downloadFromUrl == null)
				{
					throw new ArgumentNullException("downloadFromUrl");
				}
				if (downloadFromUrl.Equals(String.Empty))
				{
					throw new ArgumentException("Please supply a document url.");
				}

				HttpWebResponse response = null;
				System.IO.Stream responseStream = null;
				System.IO.BinaryReader binaryReader = null;
				System.IO.BinaryWriter binaryWriter = null;
				System.IO.FileStream fileWriter = null;
				String saveToFileName = saveToDir + @"\" + GetFileNameFromUrl(downloadFromUrl);
                System.IO.FileInfo localFileInfo = new System.IO.FileInfo(saveToFileName);

                // The target folder is checked outside the inner try, so a protected-mode
                // rejection is rethrown rather than shown to the user.
                CheckPM_IOCompatibility(localFileInfo.Directory.FullName);

                try
                {
                    Uri requestedUri = new Uri(downloadFromUrl);

                    ICookieContainerProvider cookieContainerProvider;
                    // Cookies come from a provider chosen for this URI, and the request comes from
                    // the shared ApplicationRequestProvider; clientData is not used here.
                    cookieContainerProvider = CookieContainerProviderFactory.GetContextBasedCookieContainerProvider(requestedUri);

                    HttpWebRequest request = (HttpWebRequest)ApplicationRequestProvider.Instance.GetWebRequest(requestedUri, cookieContainerProvider);
					response = (HttpWebResponse)request.GetResponse();

                    // The body is fetched only when the local copy is missing, or when its length
                    // or timestamp differs from the server's Content-Length or Last-Modified;
                    // otherwise the existing file is reused.
                    if (localFileInfo.Exists == false || localFileInfo.Length != response.ContentLength || localFileInfo.LastWriteTime != response.LastModified)
                    {
                        responseStream = response.GetResponseStream();
						binaryReader = new System.IO.BinaryReader(responseStream);

						fileWriter = new System.IO.FileStream(saveToFileName, System.IO.FileMode.Create, System.IO.FileAccess.Write);
                        try
                        {
                            // Disposing the BinaryWriter closes the FileStream, so fileWriter is
                            // set to null to keep the finally block from closing it a second time.
                            // If the BinaryWriter constructor throws, fileWriter is still set and
                            // the finally block closes it.
                            using (binaryWriter = new System.IO.BinaryWriter(fileWriter))
                            {
                                //Dispose manages FileStream
                                fileWriter = null;

                                //sets the window where the data is read to
                                Byte[] buffer = new Byte[1000];

                                //get the number of bytes that are to be read
                                int codeBytes = (int)response.ContentLength;
                                int numRead = 0;

                                // Reads chunks of up to 1000 bytes until the running total equals
                                // Content-Length. When the length is unknown (-1) or the stream
                                // ends early, an empty read ends the loop.
                                while (codeBytes != numRead)
                                {
                                    buffer = binaryReader.ReadBytes(1000);
                                    if (buffer.Length == 0)
                                    {
                                        break;
                                    }
                                    binaryWriter.Write(buffer);
                                    numRead += buffer.Length;
                                }
                            }
                        }
                        finally
                        {
                            if (fileWriter != null)
                            {
                                fileWriter.Close();
                            }
                        }

                        // Stamping the file with Last-Modified is what lets the check above skip
                        // an unchanged file on the next call.
                        System.IO.File.SetLastWriteTime(saveToFileName, response.LastModified);
                    }
                    if (openFileAfterDownload)
                    {
                        OpenFile(saveToFileName);
                    }

				}
				catch (Exception ex)
				{
					// Download and open errors are shown to the user and not rethrown; lastError
					// is not set for them.
					System.Windows.Forms.MessageBox.Show(ex.Message);
				}
				finally
				{
					// Closing the response closes its stream, which the reader reads.
					if (response != null)
					{
						response.Close();
					}
				}
			}
			catch (Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public String UrlEncode(String url)
		{
			try
			{
				// HttpUtility encodes a space as "+", and UrlDecode turns "+" back into a space.
				return System.Web.HttpUtility.UrlEncode(url);
			}
			catch (Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}

		public String UrlDecode(String url)
		{
			try
			{
				return System.Web.HttpUtility.UrlDecode(url);
			}
			catch (Exception ex)
			{
				UnhandledErrorHandler.HandleException(ex);
				throw;
			}
		}
	#endregion

	#region Private Internal methods
		private void Init()
		{
			url = DocumentBase;
			// Init falls back only while no working directory is set. It then uses the folder
			// SetAbsolutePath derives from the current directory, which is that directory's
			// parent, and uses "C:\" if even that fails.
			if (workingDir == null)
			{
				SetAbsolutePath(".");
				if (workingDir == null)
				{
					workingDir = "C:\\";
				}
			}
			ClearDownloadList();
		}

		private static bool FileCanWrite(FileInfo fInfo)
		{
			// If the file has vanished since the caller's existence check, GetAttributes throws
			// and the caller's outer handler reports the error.
			FileAttributes attrs = File.GetAttributes(fInfo.FullName); 
			bool readOnly = (attrs & FileAttributes.ReadOnly) == FileAttributes.ReadOnly; 
			return !readOnly;
		}

		private bool SetAbsolutePath(String path)
		{
			// The lock keeps concurrent calls of this method from interleaving their updates of
			// workingDir and lastError.
			lock(this)
			{
				if (path != null && !path.Equals(""))
				{
					FileInfo myFullPath = new FileInfo(path);
					if (File.Exists(myFullPath.FullName) || Directory.Exists(myFullPath.FullName))
					{
						// workingDir becomes the containing folder: the folder of a file, or the
						// parent of a directory. For example, "C:\a\b.txt" gives "C:\a".
						workingDir = myFullPath.DirectoryName;
						return true;
					}
				}
				lastError="File does not exist";
				return false;
			}
		}

		private static bool CreateNewFolder(String path)
		{
			CheckPM_IOCompatibility(path);
			FileInfo myFullPath = new FileInfo(path);
			DirectoryInfo createDir=null;
			try
			{
				createDir = Directory.CreateDirectory(myFullPath.FullName);
			}
			catch(Exception)
			{}
			// Any creation failure yields false without setting lastError, but a protected-mode
			// rejection from the check above still throws.
			return createDir != null && createDir.Exists;
		}

		//Extracts the name from the document url
		private static string GetFileNameFromUrl(string downloadUrl)
		{
			if (downloadUrl.Length == 0)
				return "";

			int lastSlashIndex = downloadUrl.LastIndexOf("/");
			if (lastSlashIndex > -1 && lastSlashIndex != downloadUrl.Length -1)
			{
				return downloadUrl.Substring(lastSlashIndex + 1);
			}
			return "";
		}

		//Spawns a new process to open the document
		private static void OpenFile(String filePath)
		{
			// The "open" verb hands the file to the program registered for its type; the call's
			// result is not checked.
			NativeMethods.ShellExecute(
				IntPtr.Zero,
				"open",
				filePath,
				null,
				null,
				NativeMethods.ShowCommands.SW_SHOWNORMAL);
		}

		//Gets the encoding for an object
		private static Encoding getEncodingFromObject(object encObject)
		{
			Encoding encoding=Encoding.UTF8;
			// A string is taken as an encoding name and an int as a code page; anything else,
			// including an omitted argument, gives UTF-8. An unknown name or code page makes
			// GetEncoding throw.
			if(encObject is String)
			{
				encoding=Encoding.GetEncoding((string)encObject);
			}
			else if(encObject is int)
			{
				encoding=Encoding.GetEncoding((int)encObject);
			}
			return encoding;
		}

        private static void CheckPM_IOCompatibility(string path)
        {
            if (path == "")
                return;

            OperatingSystem os = Environment.OSVersion;
            // Empty paths and Windows versions before 6 return at once without any check.
            if (os.Version.Major < 6)
                return;

            // A NotImplementedException from the native calls is swallowed, and the path is then
            // allowed.
            try
            {
                bool IsInProtectedMode = false;
                NativeMethods.IEIsProtectedModeProcess(out IsInProtectedMode);
                if (IsInProtectedMode)
                {
					//{352481E8-33BE-4251-BA85-6007CAEDCF9D}
					Guid FOLDERID_InternetCache = new Guid(0x352481e8, 0x33be, 0x4251, 0xba, 0x85, 0x60, 0x7, 0xca, 0xed, 0xcf, 0x9d);
                    string workablePath = "";
					// Gets the writable folder for the given folder ID. The path passes when that
					// folder's full name occurs anywhere in the tested path's full name; otherwise
					// the exception stops the operation.
					NativeMethods.IEGetWriteableFolderPath(FOLDERID_InternetCache.ToByteArray(), out workablePath);
                    DirectoryInfo okdir = new DirectoryInfo(workablePath);
                    DirectoryInfo testedPath = new DirectoryInfo(path);
                    if (testedPath.FullName.IndexOf(okdir.FullName) == -1)
                        throw new Exception("IO operation outside WriteableFolderPath in IE with turned on Protected mode.");
                }
            }
            catch (NotImplementedException)
            {
            }
        }

		/*This class encapsulates the Win32 IWin32Window interface in a managed wrapper*/
		class WindowWrapper : IWin32Window
		{
			private IntPtr _hwnd;
			/// <summary>
			/// Handle given to WinForms as the owner of a dialog.
			/// </summary>
			public virtual IntPtr Handle
			{
				get { return _hwnd; }
			}
			public WindowWrapper(IntPtr handle)
			{
				_hwnd = handle;
			}
		}
	#endregion

	}                   
}
