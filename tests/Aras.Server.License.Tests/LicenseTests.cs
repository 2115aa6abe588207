using System.Security.Cryptography;
using System.Text;
using System.Xml;
using Xunit;

namespace Aras.Server.Tests
{
    public class LicenseTests
    {
        [Fact]
        public void AWrongFrameworkKeyIsRefused()
        {
            var args = new LicenseArgs { LicenseType = "Verified", CompanyName = "Test", ExpirationDate = "2099-01-01", Count = "5", Salt = "s", Version = 11 };
            Assert.False(License.Validate(args, "not-a-key"));
            Assert.False(License.Validate(new LicenseArgs { LicenseType = "Unlimited", CompanyName = "Test", ExpirationDate = "2099-01-01", Count = "5", Salt = "s", Version = 11 }, "not-a-key"));
        }

        [Fact]
        public void AWrongAddOnKeyAnswersTheInvalidMarker()
        {
            var answer = new XmlDocument();
            answer.LoadXml(License.ValidateAddOn("0123456789abcdef", "BatchLoader", "11"));
            Assert.Equal("BatchLoader", answer.DocumentElement.GetAttribute("name"));
            string expected;
            using (var md5 = MD5.Create())
            {
                var sb = new StringBuilder();
                foreach (byte b in md5.ComputeHash(Encoding.UTF8.GetBytes("__invalid_license_key__"))) sb.Append(b.ToString("x2"));
                expected = sb.ToString();
            }
            Assert.Equal(expected, answer.DocumentElement.SelectSingleNode("license_key").InnerText, ignoreCase: true);
            Assert.Equal(string.Empty, License.Validate("<add-on name='x'><version>1</version></add-on>"));
        }
    }
}
