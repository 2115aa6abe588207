/*
 * Converts a transfer file record into display strings: its id and size are formatted with the
 * invariant culture, so digits never pick up locale-specific separators.
 */
using System.Globalization;
using Aras.Server;
using Aras.Webservices.TruCore;

namespace Aras.Server.FileExchange.DorteRo
{
	public class FileInfo
	{
		internal FileInfo(FileEntity fileEntity)
		{
			Id = fileEntity.TransactionFileId.ToString(CultureInfo.InvariantCulture);
			FileName = fileEntity.FileName;
			FileSize = fileEntity.FileSize.ToString(CultureInfo.InvariantCulture);
		}

		public string Id { get; private set; }
		public string FileName { get; private set; }
		public string FileSize { get; private set; }
	}
}
