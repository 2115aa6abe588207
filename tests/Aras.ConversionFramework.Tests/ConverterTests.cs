/*
 * Defines a converter that writes upper-cased copies of its inputs, so VaultFileConverter can be
 * run end to end. AmlConnection answers the File queries, and its Files map supplies the local
 * copies that DownloadFile copies into the working folder. The tests check the download, the
 * upload and the result the converter returns, how VaultManager places two files that share a
 * name, and that a file name climbing out of the folder is refused. The last test has
 * InnovatorConversionManager create a task from a rule's handler and template.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using Aras.ConversionFramework.Converter;
using Aras.ConversionFramework.Management;
using Aras.ConversionFramework.Utilities;
using Xunit;

namespace Aras.ConversionFramework.Tests
{
	public class ConverterTests
	{
		/// <summary>Writes each file upper-cased beside it, as name.upper.txt.</summary>
		private sealed class UpperCaseConverter : VaultFileConverter
		{
			/// <summary>
			/// Each output sits beside its input with the extension replaced. For example,
			/// notes.txt becomes notes.upper.txt.
			/// </summary>
			protected override IList<FileInfo> Convert(IDictionary<string, FileInfo> filePaths)
			{
				return filePaths.Values.Select(file =>
				{
					var target = new FileInfo(Path.ChangeExtension(file.FullName, ".upper.txt"));
					System.IO.File.WriteAllText(target.FullName, System.IO.File.ReadAllText(file.FullName).ToUpperInvariant());
					return target;
				}).ToList();
			}

			protected override string GetFileKind(FileInfo file)
			{
				return "upper";
			}

			/// <summary>
			/// The converter holds nothing that needs releasing.
			/// </summary>
			protected override void Dispose(bool disposing)
			{
			}
		}

		/// <summary>
		/// Each call creates a fresh, uniquely named folder under the temp path, so tests never
		/// share files.
		/// </summary>
		private static string NewFolder()
		{
			return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "conversion-tests", Guid.NewGuid().ToString("N"))).FullName;
		}

		private static IList<FileConversionResult> Convert(AmlConnection server, string folder)
		{
			// The task carries only its file_id, which is all the converter needs in order to find
			// the file.
			var task = ConversionTaskTests.Load(server, "<Item type='ConversionTask' id='T1'><file_id>F1</file_id></Item>");
			// The converter is disposed once Convert returns its results.
			using (var converter = new UpperCaseConverter())
				return converter.Convert(new ConversionContext(server, task, folder));
		}

		[Fact]
		public void AVaultFileConverterDownloadsTheTasksFileConvertsItAndUploadsTheResult()
		{
			string folder = NewFolder();
			// The File get answer supplies the stored file name. Files maps F1 to the local copy
			// that DownloadFile copies.
			var server = new AmlConnection(("type=\"File\" action=\"get\"", "<Item type='File' id='F1'><filename>notes.txt</filename></Item>"));
			server.Files["F1"] = Path.Combine(NewFolder(), "vault-copy");
			System.IO.File.WriteAllText(server.Files["F1"], "plain text");

			var result = Assert.Single(Convert(server, folder));

			// The first item sent is the File get for the task's file id.
			Assert.Equal("F1", server.Items[0].GetAttribute("idlist"));
			XmlElement upload = server.Items.Single(i => i.GetAttribute("action") == "add");
			Assert.Equal("notes.upper.txt", upload["filename"].InnerText);
			// The returned FileID is the id of the File item added for the upload.
			Assert.Equal(upload.GetAttribute("id"), result.FileID);
			Assert.Equal("upper", result.Kind);
			Assert.Equal("PLAIN TEXT", System.IO.File.ReadAllText(Path.Combine(folder, "notes.upper.txt")));
		}

		[Fact]
		public void TwoFilesWithTheSameNameAreDownloadedApart()
		{
			string folder = NewFolder();
			// Both files are stored as notes.txt, so the download has to keep them apart.
			var server = new AmlConnection(("type=\"File\" action=\"get\"",
				"<Item type='File' id='F1'><filename>notes.txt</filename></Item><Item type='File' id='F2'><filename>notes.txt</filename></Item>"));
			foreach (string id in new[] { "F1", "F2" })
			{
				server.Files[id] = Path.Combine(NewFolder(), "vault-copy");
				System.IO.File.WriteAllText(server.Files[id], "text of " + id);
			}

			IDictionary<string, FileInfo> files;
			using (var vault = new VaultManager(server, folder))
				files = vault.DownloadFiles(new[] { "F1", "F2" });

			// The different contents show that neither file overwrote the other.
			Assert.Equal(new[] { "text of F1", "text of F2" }, new[] { "F1", "F2" }.Select(id => System.IO.File.ReadAllText(files[id].FullName)));
			// Both downloads keep the stored name notes.txt.
			Assert.All(files.Values, file => Assert.Equal("notes.txt", file.Name));
		}

		[Fact]
		public void AFileNameLeadingOutOfTheTempFolderIsRefused()
		{
			string folder = NewFolder();
			var server = new AmlConnection(("type=\"File\" action=\"get\"", "<Item type='File' id='F1'><filename>../outside.txt</filename></Item>"));
			server.Files["F1"] = Path.Combine(NewFolder(), "vault-copy");
			System.IO.File.WriteAllText(server.Files["F1"], "plain text");

			// Conversion is refused with InvalidDataException before anything is written outside
			// the folder.
			Assert.Throws<InvalidDataException>(() => Convert(server, folder));
			Assert.False(System.IO.File.Exists(Path.Combine(folder, "..", "outside.txt")));
		}

		[Fact]
		public void AFileWhoseTypeHasARuleGetsATaskWithTheRulesHandlersAndTheDefaultConverterWhenTheRuleAllowsIt()
		{
			// The rule has an OnTaskCreating handler that decides whether to convert, and an
			// OnBeforeConvert template with sort order 128.
			const string rule = "<Item type='ConversionRule' id='R1'><Relationships>" +
				"<Item type='ConversionRuleEventHandler' id='RH1'><event_type>OnTaskCreating</event_type><sort_order>1</sort_order><related_id><Item type='Method' id='MA'><name>AllowConversion</name></Item></related_id></Item>" +
				"<Item type='ConversionRuleEventTemplate' id='RT1'><event_type>OnBeforeConvert</event_type><lock_dependencies>0</lock_dependencies><sort_order>128</sort_order><related_id><Item type='Method' id='MB'><name>Check</name></Item></related_id></Item>" +
				"</Relationships></Item>";
			var request = new XmlDocument();
			request.LoadXml("<Item type='File' id='F1' action='CreateConversionTask'/>");
			// The method answers "1" to allow creation and "0" to refuse it.
			foreach (string allowed in new[] { "1", "0" })
			{
				var server = new AmlConnection(
					("action=\"AllowConversion\"", allowed),
					("type=\"File\" id=\"F1\" action=\"get\"", "<Item type='File' id='F1'><file_type>FT1</file_type></Item>"),
					("type=\"ConversionRule\" action=\"get\"", rule),
					("type=\"Method\" action=\"get\"", "<Item type='Method' id='9F6ABD00E4AC4A62A0ACE212EC152B68'><name>InvokeStandardConverter</name></Item>"));

				new InnovatorConversionManager(server).ProcessRequest("F1", request);

				// If no task was added, SingleOrDefault returns null.
				XmlElement task = server.Items.SingleOrDefault(i => i.GetAttribute("type") == "ConversionTask" && i.GetAttribute("action") == "add");
				if (allowed == "0")
				{
					Assert.Null(task);
					continue;
				}
				Assert.Equal("F1 FT1 NotStarted", task["file_id"].InnerText + " " + task["file_type"].InnerText + " " + task["status"].InnerText);
				// The template becomes a handler running method MB at sort order 128. An OnConvert
				// handler is added with the Method the server returned, at sort order 256.
				Assert.Equal(new[] { "OnBeforeConvert MB 128", "OnConvert 9F6ABD00E4AC4A62A0ACE212EC152B68 256" },
					task.SelectNodes("Relationships/Item[@type='ConversionTaskEventHandler']").Cast<XmlElement>()
						.Select(h => h["event_type"].InnerText + " " + h.SelectSingleNode("related_id/Item/@id").Value + " " + h["sort_order"].InnerText));
			}
		}
	}
}
