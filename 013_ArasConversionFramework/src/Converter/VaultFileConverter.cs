/*
 * Provides a template for converters that work on vault files. Convert downloads the task's files
 * to the temp folder and passes the local copies to the subclass's Convert. It then uploads
 * whatever files that returns as new File items and pairs each new id with the subclass's kind for
 * that file. The context is stored before any download, so GetFileIds and subclass code can read
 * it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using Aras.ConversionFramework.Utilities;

namespace Aras.ConversionFramework.Converter
{
	public abstract class VaultFileConverter : IConverter
	{
		protected ConversionContext Context { get; private set; }

		public IList<FileConversionResult> Convert(ConversionContext context)
		{
			if (context == null) throw new ArgumentNullException("context");

			Context = context;

			IList<FileConversionResult> conversionFileResults = new List<FileConversionResult>();

			using (var vaultManager = new VaultManager(context.Connection, context.ConversionTempFolder))
			{
				var filePaths = vaultManager.DownloadFiles(GetFileIds());

				var convertedFiles = Convert(filePaths);

				var conversionResults = vaultManager.UploadFiles(convertedFiles);

				foreach (var file in convertedFiles)
				{
					// Lookup is by FileInfo reference, so each entry here is the same instance
					// that was passed to the upload.
					var fileId = conversionResults[file];
					var kind = GetFileKind(file);
					conversionFileResults.Add(new FileConversionResult(fileId, kind));
				}
			}

			return conversionFileResults;
		}

		protected abstract IList<FileInfo> Convert(IDictionary<string, FileInfo> filePaths);

		[SuppressMessage("Microsoft.Design", "CA1024:UsePropertiesWhereAppropriate")]
		protected virtual IList<string> GetFileIds()
		{
			var result = new List<string>();

			result.Add(Context.ConversionTask.FileID);

			return result;
		}

		protected abstract string GetFileKind(FileInfo file);

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		protected abstract void Dispose(bool disposing);
	}
}
