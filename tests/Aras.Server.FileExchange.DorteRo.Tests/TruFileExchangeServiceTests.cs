/*
 * Drives TruFileExchangeService through upload and download transactions. A ServerDouble holds the
 * items the service reads and writes, and a VaultDouble records the SOAP requests sent to the
 * vault. xUnit builds a new instance for each test, so each test starts from the seeded store and
 * an empty request list. Provider sets the server's current user before creating a service. Save
 * applies a transaction and reads it back with its FileExchangeTxnState relationships. The tests
 * then call the setup, start and after-transfer steps and check the stored items, the vault
 * requests and the exceptions raised.
 */
using System;
using System.Configuration;
using System.Reflection;
using System.Linq;
using System.Xml;
using Aras.IOM;
using Xunit;

namespace Aras.Server.FileExchange.DorteRo.Tests
{
    /// <summary>
    /// The provider's jobs against the TruCore stand-in (stubs/TruCoreService, served by the start
    /// at the App.config's Telrivex url), with the server and the vault as doubles.
    /// Alice (TruCore user 101) sends to Bob (102); both are users of the Home Office location.
    /// </summary>
    public class TruFileExchangeServiceTests : IDisposable
    {
        /// <summary>
        /// The data element names the exchange location; an unknown value makes the constructor
        /// throw, as the last test shows.
        /// </summary>
        private const string License = "<additional_license_data><data>HOME-OFFICE-LICENSE</data></additional_license_data>";
        private readonly VaultDouble _vault = new VaultDouble();
        /// <summary>
        /// UA is seeded as a User item, so the server accepts calls made before any Provider call
        /// changes the user.
        /// </summary>
        private readonly ServerDouble _server = new ServerDouble { UserId = "UA" };
        private readonly Uri _serverUrl = new Uri("http://127.0.0.1/Server/InnovatorServer.aspx");

        /// <summary>
        /// Outside ASP.NET, Mono's web services switch the process to the web configuration system,
        /// which reads no App.config; the test puts the App.config's system back, so the provider
        /// finds its Telrivex section as it does in the server's web.config.
        /// </summary>
        static TruFileExchangeServiceTests()
        {
            // The private static field is read before the web service is created, because creating
            // it switches the configuration system, and it is written back afterwards. If the
            // field is not found, the null-conditional operators skip both steps.
            FieldInfo configSystem = typeof(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic | BindingFlags.Static);
            object appConfig = configSystem?.GetValue(null);
            new Aras.Webservices.TruCore.Service().Dispose();
            configSystem?.SetValue(null, appConfig);
        }

        public TruFileExchangeServiceTests()
        {
            // M1 and M2 map identities IDA and IDB to exchange users 101 and 102. UA reaches IDA
            // through the Alias whose source_id is UA. Both users default to vault V1, whose URL
            // points at the VaultDouble. The Located items place files F1 and F2 in V1 at version
            // 1.
            _server.Add(
                "<Item type='IdentityToTruCoreUser' id='M1'><identityid>IDA</identityid><trucoreuserid>101</trucoreuserid></Item>" +
                "<Item type='IdentityToTruCoreUser' id='M2'><identityid>IDB</identityid><trucoreuserid>102</trucoreuserid></Item>" +
                "<Item type='Alias' id='AL1'><source_id>UA</source_id><related_id>IDA</related_id></Item>" +
                "<Item type='Vault' id='V1'><vault_url_pattern>" + _vault.Url + "</vault_url_pattern></Item>" +
                "<Item type='User' id='UA'><default_vault>V1</default_vault></Item>" +
                "<Item type='User' id='UB'><default_vault>V1</default_vault></Item>" +
                "<Item type='File' id='F1'><filename>drawing.pdf</filename></Item>" +
                "<Item type='File' id='F2'><filename>model.step</filename></Item>" +
                "<Item type='Located' id='L1'><source_id>F1</source_id><related_id>V1</related_id><file_version>1</file_version></Item>" +
                "<Item type='Located' id='L2'><source_id>F2</source_id><related_id>V1</related_id><file_version>1</file_version></Item>");
            // Bob has no alias: his identity comes from the server's identity list.
            _server.IdentityList = "IDB,WORLD";
        }

        public void Dispose()
        {
            _vault.Dispose();
        }

        private TruFileExchangeService Provider(string userId)
        {
            // UserId lives on the one shared server, so creating a provider for another user also
            // changes the user that every earlier provider's calls are made as.
            _server.UserId = userId;
            return new TruFileExchangeService(License, _server, _serverUrl);
        }

        private static XmlDocument Data(string xml)
        {
            var doc = new XmlDocument();
            doc.LoadXml(xml);
            return doc;
        }

        private Item Package()
        {
            // Built locally with loadAML and never added to the server's store; the provider
            // receives the package id P1 and its two file links.
            Item package = new Innovator(_server).newItem();
            package.loadAML("<Item type='FileExchangePackage' id='P1'><pkg_number>PKG-1</pkg_number><Relationships>" +
                "<Item type='FileExchangePackageFile'><related_id>F1</related_id></Item>" +
                "<Item type='FileExchangePackageFile'><related_id>F2</related_id></Item></Relationships></Item>");
            return package;
        }

        /// <summary>Saves the transaction as the server does and reads it back with its states.</summary>
        private Item Save(Item txn, string status = null)
        {
            // apply reaches ServerDouble as an add, which flattens the state relationships into
            // separate items whose source_id is the transaction id.
            string id = txn.apply().getID();
            if (status != null)
            {
                // Writes the status straight into the stored item, so the provider sees a finished
                // transfer without one having run.
                _server.Find(id)["txn_status"].InnerText = status;
            }
            return Read(id);
        }

        private Item Read(string id)
        {
            Item saved = new Innovator(_server).newItem("FileExchangeTxn", "get");
            saved.setID(id);
            // The server attaches every state whose source_id is this transaction, and only the
            // select part after '|' is used for those states.
            saved.setAttribute("config_path", ".|FileExchangeTxnState");
            saved.setAttribute("select", "txn_number, txn_status, txn_type, data, transfer_attempts,|file_name, file_id, status");
            return saved.apply();
        }

        private Item SetUpUpload(TruFileExchangeService alice)
        {
            // One recipient of type 1 with exchange user id 102, the user that IDB maps to.
            return alice.SetupFileExchangeUpload(Package(), Data(
                "<data><recipients><recipient type='1' id='102'/></recipients><keep>30</keep><comments>For review</comments></data>"));
        }

        private static string TxnId(Item txn)
        {
            // The data property holds an XML document whose /data/txn_id is the transaction id the
            // exchange service issued.
            return Data(txn.getProperty("data")).SelectSingleNode("/data/txn_id").InnerText;
        }

        [Fact]
        public void UploadSetupCreatesTheExchangeTransactionAndOneStatePerFile()
        {
            TruFileExchangeService alice = Provider("UA");
            Item txn = SetUpUpload(alice);

            Assert.Equal("Upload", txn.getProperty("txn_type"));
            Assert.Equal("P1", txn.getProperty("package"));
            Assert.Equal("For review", txn.getProperty("comments"));
            Item states = txn.getRelationships("FileExchangeTxnState");
            // One state per package file, in stored order: F1, then F2.
            Assert.Equal(new[] { "F1", "F2" }, Enumerable.Range(0, 2).Select(i => states.getItemByIndex(i).getProperty("file_id")));
            Assert.All(Enumerable.Range(0, 2), i => Assert.Equal("NotStarted", states.getItemByIndex(i).getProperty("status")));
            Assert.NotEqual("", alice.Location.TruCoreService.GetTransactionReferenceNumber(TxnId(txn)));
            // actual_recipients holds what the exchange service reports for user 102, including
            // the first name.
            XmlNode bob = Data(txn.getProperty("data")).SelectSingleNode("/data/actual_recipients/user");
            Assert.Equal("102", bob.Attributes["id"].Value);
            Assert.Equal("Bob", bob.Attributes["first_name"].Value);
        }

        [Fact]
        public void StartingAnUploadSendsTheFilesToTheVaultHoldingThem()
        {
            TruFileExchangeService alice = Provider("UA");
            Item txn = Save(SetUpUpload(alice));

            alice.StartFileExchangeTxn(txn);

            var request = Assert.Single(_vault.Requests);
            // The vault URL ends in vaultserver.aspx, but the request goes to TelrivexService.aspx
            // in the same folder.
            Assert.Equal("/vault/TelrivexService.aspx", request.Path);
            Assert.Equal("PostFileExchangeRequest", request.SoapAction);
            XmlElement root = request.Body.DocumentElement;
            Assert.Equal("UPLOAD", root.GetAttribute("action"));
            Assert.Equal(txn.getID(), root.GetAttribute("fex_txn_id"));
            Assert.Equal(TxnId(txn), root["txn_id"].InnerText);
            Assert.Equal("ftp://127.0.0.1:2121", root["host"].InnerText);
            Assert.Equal("100", root.SelectSingleNode("srv_user/id").InnerText);
            Assert.NotEqual("", root["free_comunity_public_key"].InnerText);
            Item states = txn.getRelationships("FileExchangeTxnState");
            // rel_file_id carries the state item ids, not the file ids; both sides are sorted so
            // the order of files in the request does not matter.
            Assert.Equal(Enumerable.Range(0, 2).Select(i => states.getItemByIndex(i).getID()).OrderBy(s => s),
                root.SelectNodes("files/file/rel_file_id").Cast<XmlNode>().Select(n => n.InnerText).OrderBy(s => s));
        }

        [Fact]
        public void AnUploadTheVaultRefusesLeavesTheTransactionErrorOccurred()
        {
            // Stopping the vault listener first makes the start's request fail.
            _vault.Dispose();
            TruFileExchangeService alice = Provider("UA");
            Item txn = Save(SetUpUpload(alice));

            var error = Assert.Throws<TruExchangeServiceException>(() => alice.StartFileExchangeTxn(txn));

            Assert.Contains("V1", error.Message);
            // The failure is written to the stored transaction as well as raised.
            Assert.Equal("ErrorOccurred", ServerDouble.Prop(_server.Find(txn.getID()), "txn_status"));
        }

        [Fact]
        public void ARetryWithNothingFailedIsRefused()
        {
            TruFileExchangeService alice = Provider("UA");
            Item txn = Save(SetUpUpload(alice));
            // Marking every stored state Success and then reading the transaction again gives the
            // provider nothing to retry.
            foreach (XmlElement state in _server.Related(txn.getID(), "FileExchangeTxnState"))
            {
                state["status"].InnerText = "Success";
            }

            var error = Assert.Throws<TruExchangeServiceException>(() => alice.StartFileExchangeTxn(Read(txn.getID())));
            Assert.Contains("no failed file transfers", error.Message);
        }

        [Fact]
        public void AfterTheUploadTheRecipientCanSetUpAndStartTheDownload()
        {
            TruFileExchangeService alice = Provider("UA");
            // The upload is marked Success and the notification is sent, which the download needs;
            // the next test omits both.
            Item upload = Save(SetUpUpload(alice), "Success");
            alice.AfterTransferAllNotification(upload);

            TruFileExchangeService bob = Provider("UB");
            // Provider("UB") switches the shared server's user, so the download is set up and
            // saved as UB. UB has no Alias and resolves to IDB through IdentityList.
            Item download = Save(bob.SetupFileExchangeDownload(Data("<data><txn_id>" + TxnId(upload) + "</txn_id></data>")));
            bob.StartFileExchangeTxn(download);

            Assert.Equal("Download", download.getProperty("txn_type"));
            // The upload was never started here, so the single vault request is the download's,
            // carrying the stored file names.
            XmlElement root = Assert.Single(_vault.Requests).Body.DocumentElement;
            Assert.Equal("DOWNLOAD", root.GetAttribute("action"));
            Assert.Equal(new[] { "drawing.pdf", "model.step" },
                root.SelectNodes("files/file/file_name").Cast<XmlNode>().Select(n => n.InnerText).OrderBy(s => s));
        }

        [Fact]
        public void ADownloadBeforeTheFilesAreUploadedIsNotStarted()
        {
            // The upload keeps its initial status and is never notified.
            Item upload = Save(SetUpUpload(Provider("UA")));
            TruFileExchangeService bob = Provider("UB");
            Item download = Save(bob.SetupFileExchangeDownload(Data("<data><txn_id>" + TxnId(upload) + "</txn_id></data>")));

            Assert.Throws<TruExchangeServiceException>(() => bob.StartFileExchangeTxn(download));
            // The refusal comes before any vault request is made.
            Assert.Empty(_vault.Requests);
        }

        [Fact]
        public void AfterTheDownloadTheTransactionIsReceivedAndNoLongerOffered()
        {
            TruFileExchangeService alice = Provider("UA");
            Item upload = Save(SetUpUpload(alice), "Success");
            alice.AfterTransferAllNotification(upload);
            TruFileExchangeService bob = Provider("UB");
            XmlDocument data = Data("<data><txn_id>" + TxnId(upload) + "</txn_id></data>");
            // After the notification below, the upload's transaction is no longer offered to UB,
            // so a second setup with the same txn_id throws ArgumentException.
            Item download = Save(bob.SetupFileExchangeDownload(data), "Success");

            bob.AfterTransferAllNotification(download);

            Assert.Throws<ArgumentException>(() => bob.SetupFileExchangeDownload(data));
        }

        [Fact]
        public void AUserWithoutATruCoreIdentityIsRefused()
        {
            // With only WORLD in the list and no Alias for UB, no identity maps to an exchange
            // user.
            _server.IdentityList = "WORLD";
            TruFileExchangeService bob = Provider("UB");

            var error = Assert.Throws<TruExchangeServiceException>(() => bob.SetupFileExchangeDownload(Data("<data><txn_id>x</txn_id></data>")));
            Assert.Contains("Can't find any Telrivex user", error.Message);
        }

        [Fact]
        public void AServerThatRefusesTheUserGivesTheProvidersOwnMessage()
        {
            // UX is not a stored item, so every server call answers with a Fault; the provider
            // reports this with its own message.
            TruFileExchangeService stranger = Provider("UX");

            var error = Assert.Throws<TruExchangeServiceException>(() => stranger.SetupFileExchangeDownload(Data("<data><txn_id>x</txn_id></data>")));
            Assert.Contains("no users associated", error.Message);
        }

        [Fact]
        public void ALicenseTheExchangeServiceDoesNotKnowCannotConnect()
        {
            Assert.Throws<TruExchangeServiceException>(() => new TruFileExchangeService(
                "<additional_license_data><data>UNKNOWN</data></additional_license_data>", _server, _serverUrl));
        }
    }
}
