/*
 * Records one transferred file: its id and name, an optional relationship id, and a local path
 * that callers set themselves.
 */
namespace Aras.Server.FileExchange.BelvoVo {
	internal class TruFileInfo {
		internal string FileId;
		internal string FileName;
		internal string RelId;
		internal string FilePath;

		internal TruFileInfo(string fileId, string fileName) {
			FileId = fileId;
			FileName = fileName;
		}

		internal TruFileInfo(string fileId, string fileName, string fileRelId) : this(fileId, fileName) {
			RelId = fileRelId;
		}
	}
}
