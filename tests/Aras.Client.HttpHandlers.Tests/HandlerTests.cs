/*
 * Drives the started web application through Site.Send and checks the four handlers only by
 * status, headers and body text. Each XML validator case posts one document that holds a schema
 * element and a targetXml element, and expects a Result element back whatever goes wrong. The
 * localization cases check what a reply draws from each of its data sources, and the last two
 * check which files are served.
 */
using Tests.Shared;
using Xunit;

namespace Aras.Client.HttpHandlers.Tests
{
    /// <summary>The four handlers as the started Client application serves them.</summary>
    public class HandlerTests
    {
        /// <summary>
        /// The schema declares a single element named a of type xs:int. It sits in CDATA so that it
        /// reaches the handler as text inside the posted document.
        /// </summary>
        private const string Schema = "<schema namespace=''><![CDATA[<xs:schema xmlns:xs='http://www.w3.org/2001/XMLSchema'><xs:element name='a' type='xs:int'/></xs:schema>]]></schema>";

        [Fact]
        public void XmlValidatorAcceptsAValidDocument()
        {
            // The value 5 fits xs:int, so the reply is the bare true Result with no errorMessage
            // element.
            var r = Site.Send("/Client/scripts/XmlValidatorHandler.ashx", "<x>" + Schema + "<targetXml><![CDATA[<a>5</a>]]></targetXml></x>");
            Assert.Equal("<Result><isvalid>true</isvalid></Result>", r.Body);
        }

        [Fact]
        public void XmlValidatorReportsAnInvalidDocumentAndMalformedInput()
        {
            // A non-numeric value fails the int type, and the message is expected to quote the
            // offending value.
            var r = Site.Send("/Client/scripts/XmlValidatorHandler.ashx", "<x>" + Schema + "<targetXml><![CDATA[<a>x</a>]]></targetXml></x>");
            Assert.StartsWith("<Result><isvalid>false</isvalid><errorMessage>", r.Body);
            Assert.Contains("'x'", r.Body);
            // A malformed request gets the same false Result shape rather than an error status.
            var malformed = Site.Send("/Client/scripts/XmlValidatorHandler.ashx", "<x><unclosed></x>");
            Assert.StartsWith("<Result><isvalid>false</isvalid><errorMessage>", malformed.Body);
        }

        [Fact]
        public void XmlValidatorReportsAMalformedTargetDocument()
        {
            // Mismatched tags inside the target document still give status 200 and a false Result.
            var r = Site.Send("/Client/scripts/XmlValidatorHandler.ashx", "<x>" + Schema + "<targetXml><![CDATA[<a>5</b>]]></targetXml></x>");
            Assert.Equal(200, r.Status);
            Assert.StartsWith("<Result><isvalid>false</isvalid><errorMessage>", r.Body);
        }

        [Fact]
        public void LocalizationDataMergesTheCldrFilesWithTheCultureData()
        {
            // The expected values come from three sources: the locale's own file, the root file
            // for keys the locale lacks, and the .NET culture's date pattern.
            var r = Site.Send("/Client/LocalizationDataFormatHandler.ashx?type=Date&locale=ru-ru");
            Assert.Equal(200, r.Status);
            Assert.Contains("\"field-weekday\":\"День недели\"", r.Body); // from ru/gregorian.js
            Assert.Contains("\"field-month\":\"Month\"", r.Body);          // from the root file
            Assert.Contains("\"dateFormat-short\":\"dd.MM.yyyy\"", r.Body); // from .NET's culture
            // 31536000 seconds is one year, so the reply may be cached for that long.
            Assert.Contains("max-age=31536000", r.Headers["Cache-Control"]);
            // An unknown locale is expected to still produce number data.
            var number = Site.Send("/Client/LocalizationDataFormatHandler.ashx?type=Number&locale=xx-not-a-locale");
            Assert.Contains("\"percentSign\":\"%\"", number.Body);
        }

        [Fact]
        public void LocalizationDataKeepsQuotedWordsOfADatePattern()
        {
            var r = Site.Send("/Client/LocalizationDataFormatHandler.ashx?type=Date&locale=lv-lv");
            // The quoted literal 'gada' must come through the pattern conversion intact.
            Assert.Contains("\"dateFormat-long\":\"EEEE, yyyy. 'gada' d. MMMM\"", r.Body);
        }

        [Fact]
        public void LocalizationDataRefusesAnUnknownType()
        {
            // Any type other than the ones the handler knows ends in status 500.
            Assert.Equal(500, Site.Send("/Client/LocalizationDataFormatHandler.ashx?type=Plural&locale=ru-ru").Status);
        }

        [Fact]
        public void TimeZoneMappingConcatenatesTheNamedFilesOnly()
        {
            // The second name climbs out of the folder, yet the test expects the northamerica
            // zones and none of the config file's text.
            var r = Site.Send("/Client/scripts/TimeZoneMappingHandler.ashx?tzFileNames=europe,../../web.config/northamerica");
            Assert.StartsWith("Zone\tEurope/Moscow", r.Body);
            Assert.Contains("Zone\tAmerica/New_York", r.Body);
            Assert.DoesNotContain("configuration", r.Body);
        }

        [Fact]
        public void FirefoxExtensionServesThePackage()
        {
            var r = Site.Send("/Client/scripts/FirefoxExtension.ashx");
            Assert.Equal("application/x-xpinstall", r.Headers["Content-Type"]);
            Assert.Equal("placeholder extension package\n", r.Body);
        }
    }
}
