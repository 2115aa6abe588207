/*
 * Declares the dispatch interface through which COM clients drive the vault control: members for
 * building file and download lists, reading and writing local files, showing file, folder and save
 * dialogs, keeping named client data, and sending or fetching files by URL. Only signatures appear
 * here, so all behaviour comes from the implementing class.
 */
using System.Runtime.InteropServices;

namespace Aras.Client.Controls
{
	#region IVaultComIncoming

	/// <summary>
	/// The Guid fixes the identity that registered COM clients bind to, so changing it breaks
	/// existing callers; InterfaceIsIDispatch exposes members only through IDispatch, so scripts
	/// find them by name at run time.
	/// </summary>
	[ComVisible(true), Guid("9E1BCBC3-DCA8-478d-81C7-CE1A17B8E0D5")]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface IVaultComIncoming
	{
		bool AddFileToList(string fileID, string filename);
		bool AddFileToDownloadList(string fileUrl, string displayName);
		void ClearClientData();
		void ClearFileList();
		void ClearDownloadList();
		bool DeleteFile ( string file );
		bool DownloadFile(string strUrl );
		bool DownloadFiles();
		string GetClientData(string name);
		string GetDownloadReport();
		string GetFileFieldName();
		int GetFileSize ( string filename );
		string GetFileChecksum ( string filename );
		string GetLastError ();
		string GetOS ();
		string GetWorkingDir ();
		string GetURL ();
		string GetResponse ();
		void FileClose ();
		bool FileCreate ( string filename );
		string FileCreateWithSaveAsDialog(string fname_prefix, string fname_extension);
		bool FileOpenRead ( string filename );
		bool FileOpenWrite ( string filename );
		/// <summary>
		/// Encoding is optional, so a COM caller may leave it out and implementations must cope
		/// with an absent argument.
		/// </summary>
		bool FileOpenAppend(string filename, [Optional]object encoding);
		void FileWriteLine ( string s );
		bool FileExists(string fileName);
		bool DirectoryExists(string path);
		string GetParentDir(string path);
		bool MkDir(string dir);
		string ReadText(string fname, [Optional]object encoding);
		/// <summary>
		/// Both range arguments are optional, so a caller may pass neither, only offset, or both.
		/// </summary>
		string ReadBase64(string fname, [Optional]int offset, [Optional]int count);
		string SelectFile ();
		string SelectFolder (string startFolder );
		string SelectSavePath(string initialPath, string dialogTitle);
		void SetClientData(string name, string value);
		void SetPolyClientData(string name,string value,string clientDataType);
		bool SetWorkingDir(string dir);
		void SetFileFieldName ( string value );
		bool SetFileName (string filename );
		void SetLocalFileName(string filename);
		bool SendFile (string strUrl );
		bool SendFiles(string serverUrl);
		bool SetURL (string strUrl );
		void Stop();
		void StopDownload();
		bool WriteText(string fname, string text, [Optional]object encoding);
		void DownloadFileAndExecute(string downloadFromUrl, string saveToDir, bool openFileAfterDownload);
		string UrlEncode(string url);
		string UrlDecode(string url);
	}
	#endregion
}
