/*
 * Encrypts and decrypts files through FileEncryptionAndDecryption by writing XML job files into a
 * per-test temporary folder and passing their paths. The sender and receiver keys are static, so
 * they are made once for the class. Encrypt seals plain.bin into sealed.bin for a receiver's
 * public key, and DecryptConfig builds the matching job, which writes back.bin using the
 * receiver's private key. The tests cover a round trip, the session-key size for a small receiver
 * key, a wrong receiver and a damaged footer.
 */
using System;
using System.IO;
using Aras.Server.FileExchange.SelvaTia;
using Tests.FileExchange;
using Xunit;

namespace Aras.Server.FileExchange.SelvaTia.Tests
{
    public class FileEncryptionAndDecryptionTests : IDisposable
    {
        /// <summary>
        /// A GUID in the name keeps runs apart; Dispose deletes the folder with everything inside
        /// it.
        /// </summary>
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "selvatia-" + Guid.NewGuid().ToString("N"));
        private static readonly LorreroKeys Sender = new LorreroKeys("truaras");
        private static readonly LorreroKeys Receiver = new LorreroKeys("42");

        public FileEncryptionAndDecryptionTests()
        {
            Directory.CreateDirectory(_dir);
        }

        public void Dispose()
        {
            Directory.Delete(_dir, true);
        }

        /// <summary>
        /// The receiver user id is always 42, whatever keys are given, so a foreign key is still
        /// presented as receiver 42. The file names are fixed, so a second call in one test
        /// overwrites the first job and its files.
        /// </summary>
        private string Config(string name, string action, string senderKey, string receiverKey, string input, string output)
        {
            string path = Path.Combine(_dir, name);
            File.WriteAllText(path, "<ROOT><ACTION>" + action + "</ACTION><SENDER>truaras</SENDER>" + senderKey +
                "<RECEIVER><METADATA><RECEIVERUSERID>42</RECEIVERUSERID>" + receiverKey + "</METADATA></RECEIVER>" +
                "<FILELIST><FILE><INPUTFILE>" + input + "</INPUTFILE><OUTPUTFILE>" + output + "</OUTPUTFILE></FILE></FILELIST></ROOT>");
            return path;
        }

        private string Encrypt(byte[] content, LorreroKeys receiver = null)
        {
            string plain = Path.Combine(_dir, "plain.bin"), sealedFile = Path.Combine(_dir, "sealed.bin");
            File.WriteAllBytes(plain, content);
            FileEncryptionAndDecryption.FileEncryptOrDecrypt(Config("send.xml", "Encryption",
                "<SENDERPRIVATEKEY>" + Sender.PrivateHex + "</SENDERPRIVATEKEY>", "<PUBLICKEY>" + (receiver ?? Receiver).PublicHex + "</PUBLICKEY>", plain, sealedFile));
            return sealedFile;
        }

        private string DecryptConfig(string sealedFile, string receiverPrivateHex)
        {
            return Config("receive.xml", "Decryption", "<SENDERPUBLICKEY>" + Sender.PublicHex + "</SENDERPUBLICKEY>",
                "<RECEIVERPRIVATEKEY>" + receiverPrivateHex + "</RECEIVERPRIVATEKEY>", sealedFile, Path.Combine(_dir, "back.bin"));
        }

        [Fact]
        public void AnEncryptedFileDecryptsBackForItsReceiver()
        {
            var content = new byte[100000];
            // A fixed seed produces the same 100000 bytes on every run.
            new Random(7).NextBytes(content);
            string sealedFile = Encrypt(content);
            // A different length shows that a header and a footer were added around the content.
            Assert.NotEqual(content.Length, new FileInfo(sealedFile).Length);

            FileEncryptionAndDecryption.FileEncryptOrDecrypt(DecryptConfig(sealedFile, Receiver.PrivateHex));

            Assert.Equal(content, File.ReadAllBytes(Path.Combine(_dir, "back.bin")));
        }

        [Fact]
        public void AReceiverKeyUnder1024BitsStillGetsA16ByteSessionKey()
        {
            var small = new LorreroKeys("42", 512);
            string sealedFile = Encrypt(new byte[] { 1, 2, 3, 4, 5 }, small);
            // The assert below reads offsets 142 and 143 as one big-endian number; << binds
            // tighter than |, so bytes 0x00 and 0x10 give 16.
            byte[] bytes = File.ReadAllBytes(sealedFile);
            // Header 52, one destination of 24 plus its 64-byte envelope, then the marker and the key size.
            Assert.Equal(16, bytes[140 + 2] << 8 | bytes[140 + 3]);

            FileEncryptionAndDecryption.FileEncryptOrDecrypt(DecryptConfig(sealedFile, small.PrivateHex));
            Assert.Equal(new byte[] { 1, 2, 3, 4, 5 }, File.ReadAllBytes(Path.Combine(_dir, "back.bin")));
        }

        [Fact]
        public void AnotherReceiversKeyCannotDecrypt()
        {
            string sealedFile = Encrypt(new byte[] { 1, 2, 3, 4, 5 });
            // A different key pair. The job still names receiver 42, and decryption refuses it
            // with an ArgumentException.
            var other = new LorreroKeys("43");

            var error = Assert.Throws<ArgumentException>(() => FileEncryptionAndDecryption.FileEncryptOrDecrypt(DecryptConfig(sealedFile, other.PrivateHex)));
            Assert.Contains("destinations in common", error.Message);
        }

        [Fact]
        public void AFileWithADamagedFooterIsRefused()
        {
            string sealedFile = Encrypt(new byte[] { 1, 2, 3, 4, 5 });
            // XOR with 0xFF changes every bit of the byte at Length - 136, and decryption reports
            // this as a footer cookie error.
            byte[] bytes = File.ReadAllBytes(sealedFile);
            // The footer's cookie and length come before the signature, 128 bytes for a 1024-bit key.
            bytes[bytes.Length - 128 - 8] ^= 0xFF;
            File.WriteAllBytes(sealedFile, bytes);

            var error = Assert.Throws<IOException>(() => FileEncryptionAndDecryption.FileEncryptOrDecrypt(DecryptConfig(sealedFile, Receiver.PrivateHex)));
            Assert.Contains("footer cookie", error.Message);
        }
    }
}
