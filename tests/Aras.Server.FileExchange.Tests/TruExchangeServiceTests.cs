using System;
using System.IO;
using System.Threading.Tasks;
using System.Xml;
using Aras.Server.FileExchange.BelvoVo;
using Aras.Server.FileExchange.SelvaTia;
using Tests.FileExchange;
using Xunit;

namespace Aras.Server.FileExchange.Tests
{
    public class TruExchangeServiceTests : IDisposable
    {
        private const string FileId = "A1B2C3D4E5F60718293A4B5C6D7E8F90";
        private static readonly LorreroKeys Community = new LorreroKeys("truaras");
        private static readonly LorreroKeys ServiceUser = new LorreroKeys("42");
        private readonly FtpsServer _ftps = new FtpsServer();
        private readonly ServerListener _server = new ServerListener();
        private readonly string _vault = Path.Combine(Path.GetTempPath(), "vault-" + Guid.NewGuid().ToString("N"));
        private readonly byte[] _content = new byte[70000];

        public TruExchangeServiceTests()
        {
            Directory.CreateDirectory(Path.Combine(_ftps.Root, "in"));
            Directory.CreateDirectory(Path.Combine(_ftps.Root, "out"));
            new Random(3).NextBytes(_content);
        }

        public void Dispose()
        {
            _server.Dispose();
            _ftps.Dispose();
            if (Directory.Exists(_vault)) Directory.Delete(_vault, true);
        }

        private XmlDocument Request(string action, string service = "Aras.TelrivexTRUAras", string fexTxnId = "FEX1")
        {
            var doc = new XmlDocument();
            doc.LoadXml("<FileExchange service='" + service + "' action='" + action + "'" + (fexTxnId == null ? "" : " fex_txn_id='" + fexTxnId + "'") + ">" +
                "<txn_id>T100</txn_id><user_name>" + FtpsServer.User + "</user_name><user_pwd>" + FtpsServer.Password + "</user_pwd>" +
                "<host>" + _ftps.Host + "</host><upload_dir>in</upload_dir><download_dir>out</download_dir>" +
                "<free_comunity_public_key>" + Community.PublicHex + "</free_comunity_public_key><free_comunity_private_key>" + Community.PrivateHex + "</free_comunity_private_key>" +
                "<srv_user><id>42</id><public_key>" + ServiceUser.PublicHex + "</public_key></srv_user>" +
                "<files><file><rel_file_id>REL1</rel_file_id><file_id>" + FileId + "</file_id><file_name>report 1.txt</file_name></file></files></FileExchange>");
            return doc;
        }

        private void Transfer(XmlDocument request)
        {
            new TruExchangeService(VaultWorkerRequest.Context(_vault, _server.Url), request).TransferFile();
        }

        private string VaultPath(string fileId, string name)
        {
            return Path.Combine(_vault, "Main", fileId.Substring(0, 1), fileId.Substring(1, 2), fileId.Substring(3), name);
        }

        private static void Crypt(string dir, string action, string senderKey, string receiverKey, string input, string output)
        {
            string config = Path.Combine(dir, action + ".xml");
            File.WriteAllText(config, "<ROOT><ACTION>" + action + "</ACTION>" + senderKey + "<RECEIVER><METADATA>" + receiverKey + "</METADATA></RECEIVER>" +
                "<FILELIST><FILE><INPUTFILE>" + input + "</INPUTFILE><OUTPUTFILE>" + output + "</OUTPUTFILE></FILE></FILELIST></ROOT>");
            FileEncryptionAndDecryption.FileEncryptOrDecrypt(config);
            File.Delete(config);
        }

        private static XmlElement ResultRelationship(string body)
        {
            var doc = new XmlDocument();
            doc.LoadXml(body);
            return (XmlElement)doc.SelectSingleNode("Item[@type='FileExchangeTxn']/Relationships/Item[@type='FileExchangeTxnState']");
        }

        [Fact]
        public void ADownloadIsFetchedOverFtpsDecryptedIntoTheVaultTreeAndReported()
        {
            string plain = Path.Combine(_ftps.Root, "plain.bin");
            File.WriteAllBytes(plain, _content);
            Crypt(_ftps.Root, "Encryption", "<SENDERPRIVATEKEY>" + Community.PrivateHex + "</SENDERPRIVATEKEY>", "<PUBLICKEY>" + Community.PublicHex + "</PUBLICKEY>",
                plain, Path.Combine(_ftps.Root, "out", "T100_report 1.txt"));

            Transfer(Request("download"));

            Assert.Equal("InProgress", ResultRelationship(_server.Next("ProcessFileTransferResult")).SelectSingleNode("status").InnerText);
            XmlElement result = ResultRelationship(_server.Next("ProcessFileTransferResult"));
            Assert.Equal("Success", result.SelectSingleNode("status").InnerText);
            Assert.Equal("text/plain", result.SelectSingleNode("mimetype").InnerText);
            Assert.Equal("FT1", result.SelectSingleNode("file_type").InnerText);
            string newId = result.SelectSingleNode("file_id").InnerText;
            Assert.Equal(_content, File.ReadAllBytes(VaultPath(newId, "report 1.txt")));
            Assert.Equal(Aras.Utils.EasyFileInfo.GetFileChecksum(VaultPath(newId, "report 1.txt")), result.SelectSingleNode("file_checksum").InnerText);
        }

        [Fact]
        public void ADownloadThatCannotBeWrittenLocallyIsReportedAsFailed()
        {
            string plain = Path.Combine(_ftps.Root, "plain.bin");
            File.WriteAllBytes(plain, _content);
            Crypt(_ftps.Root, "Encryption", "<SENDERPRIVATEKEY>" + Community.PrivateHex + "</SENDERPRIVATEKEY>", "<PUBLICKEY>" + Community.PublicHex + "</PUBLICKEY>",
                plain, Path.Combine(_ftps.Root, "out", "T100_report 1.txt"));
            // A folder in the place of the downloaded file makes every local write fail.
            Directory.CreateDirectory(Path.Combine(_vault, "Telrivex", "download.tmp", "T100_report 1.txt"));

            Assert.True(Task.Run(() => Transfer(Request("download"))).Wait(TimeSpan.FromSeconds(90)), "The download did not end");

            Assert.Equal("InProgress", ResultRelationship(_server.Next("ProcessFileTransferResult")).SelectSingleNode("status").InnerText);
            Assert.Equal("ErrorOccurred", ResultRelationship(_server.Next("ProcessFileTransferResult")).SelectSingleNode("status").InnerText);
            // The log-off follows the report; the listener stays until it has come.
            _server.Next("Logoff");
        }

        [Fact]
        public void AnUploadIsEncryptedForTheServiceUserAndStoredOnTheFtpsServer()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(VaultPath(FileId, "report 1.txt")));
            File.WriteAllBytes(VaultPath(FileId, "report 1.txt"), _content);

            Transfer(Request("upload"));

            Assert.Equal("InProgress", ResultRelationship(_server.Next("ProcessFileTransferResult")).SelectSingleNode("status").InnerText);
            Assert.Equal("Success", ResultRelationship(_server.Next("ProcessFileTransferResult")).SelectSingleNode("status").InnerText);
            string uploaded = Path.Combine(_ftps.Root, "in", "T100_report 1.txt"), back = Path.Combine(_ftps.Root, "back.bin");
            Assert.NotEqual(_content.Length, new FileInfo(uploaded).Length);
            Crypt(_ftps.Root, "Decryption", "<SENDERPUBLICKEY>" + Community.PublicHex + "</SENDERPUBLICKEY>", "<RECEIVERPRIVATEKEY>" + ServiceUser.PrivateHex + "</RECEIVERPRIVATEKEY>", uploaded, back);
            Assert.Equal(_content, File.ReadAllBytes(back));
            Assert.Empty(Directory.GetFiles(Path.Combine(_vault, "Telrivex"), "*", SearchOption.AllDirectories));
        }

        [Fact]
        public void RequestsForAnotherServiceOrActionOrWithoutATransactionAreRefused()
        {
            Assert.Throws<NotSupportedException>(() => Transfer(Request("upload", service: "Other.Service")));
            Assert.Throws<NotSupportedException>(() => Transfer(Request("delete")));
            Assert.Throws<ArgumentException>(() => Transfer(Request("download", fexTxnId: null)));
            Assert.Equal(0, _server.Requests.Count);
        }
    }
}
