/*
 * Drives the running Client site over HTTP through Site.Send. Forms and licence data are posted,
 * then fetched back with the token cookie from the post's Set-Cookie header. A fetch must match
 * the posted values and succeeds once: a second try, or one with a changed key, gets 404. Other
 * tests check the banner frame, solution and test views, and time zone name mapping.
 */
using System;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Tests.Shared;
using Xunit;

namespace Aras.Client.Core.Tests
{
    /// <summary>The MVC jobs of the started Client application: routes, controllers, views.</summary>
    public class MvcTests
    {
        private const string Form = "/Client/Modules/aras.innovator.core.Form/";

        /// <summary>
        /// Pairs alternate name and value, and only values are escaped, so ("a", "x y") gives
        /// a=x%20y. An odd count makes pairs[i + 1] throw IndexOutOfRangeException.
        /// </summary>
        private static string FormBody(params string[] pairs)
        {
            var body = new StringBuilder();
            for (int i = 0; i < pairs.Length; i += 2)
                body.Append(i == 0 ? "" : "&").Append(pairs[i]).Append('=').Append(Uri.EscapeDataString(pairs[i + 1]));
            return body.ToString();
        }

        /// <summary>The token cookie that CacheableController set, to send back as a browser would.</summary>
        private static WebHeaderCollection TokenCookie(WebHeaderCollection responseHeaders)
        {
            // The regex takes the first FormCache_Token_ name=value, stopping before ';' or ','.
            // With no Set-Cookie header the match is empty, and an empty Cookie header is sent.
            var cookie = Regex.Match(responseHeaders["Set-Cookie"] ?? "", @"FormCache_Token_\w+=[^;,]+").Value;
            return new WebHeaderCollection { { "Cookie", cookie } };
        }

        private static (int Status, string Body, WebHeaderCollection Headers) Post(string path, params string[] pairs)
        {
            return Site.Send(path, FormBody(pairs), "application/x-www-form-urlencoded");
        }

        [Fact]
        public void PostedFormIsRenderedAndFetchedOnce()
        {
            // js_info holds the five values that later make up the GetForm query: form id, item
            // type id, mode, language code and database.
            const string jsInfo = "<js_info><formId>F1</formId><itemTypeId>IT1</itemTypeId><mode>add</mode><languageCode>en</languageCode><database>db</database></js_info>";
            // FD2 comes first in the XML but has the higher sort_order, so rendering must put FD1
            // first.
            const string form = "<Item type='Form' id='F1'><name>Part</name><Relationships><Item type='Body' id='B1'><Relationships>"
                + "<Item type='Field' id='FD2'><name>state</name><label>State</label><field_type>text</field_type><display_length>20</display_length><sort_order>20</sort_order><propertytype_id is_null='1'/></Item>"
                + "<Item type='Field' id='FD1'><name>item_number</name><label>Number</label><field_type>text</field_type><sort_order>10</sort_order><propertytype_id>P1</propertytype_id></Item>"
                + "</Relationships></Item></Relationships></Item>";
            // P1 is readonly, and only FD1 points at it through propertytype_id.
            const string itemType = "<Item type='ItemType' id='IT1'><Relationships><Item type='Property' id='P1'><name>item_number</name><readonly>1</readonly></Item></Relationships></Item>";
            var posted = Post(Form + "PostForm", "JSInfo", jsInfo, "FormInfo", form, "ItemTypeInfo", itemType,
                "AllLanguages", "<Item type='Language'><Relationships><Item type='Language'><code>en</code></Item></Relationships></Item>",
                "ListInfo", "<Item type='List'/>", "FilterListInfo", "<Item type='List'/>", "ResourceInfo", "{\"ok\":\"OK\"}");
            Assert.Equal("\"ok\"", posted.Body);

            var cookie = TokenCookie(posted.Headers);
            const string key = "GetForm?FormId=F1&ItemTypeId=IT1&Mode=add&LanguageCode=en&DataBase=db";
            // Changing only Mode gives 404, so the stored form is keyed by the query values, Mode
            // among them.
            Assert.Equal(404, Site.Send(Form + key.Replace("Mode=add", "Mode=edit"), headers: cookie).Status);
            var page = Site.Send(Form + key, headers: cookie);
            Assert.Equal(200, page.Status);
            Assert.Contains("<title>Part</title>", page.Body);
            // Fields in sort order, the property named by propertytype_id read-only, the other not.
            Assert.True(page.Body.IndexOf("Number") < page.Body.IndexOf("State"));
            Assert.Matches("id=\"item_number\" name=\"item_number\"[^>]*readonly", page.Body);
            Assert.DoesNotMatch("id=\"state\"[^>]*readonly", page.Body);
            // A length without a unit gives the field its width as a size attribute.
            Assert.Matches("id=\"state\"[^>]* size=\"20\"", page.Body);
            // 31536000 seconds is 365 days.
            Assert.Contains("max-age=31536000", page.Headers["Cache-Control"]);
            // The same key a second time is 404, because the form is handed out only once.
            Assert.Equal(404, Site.Send(Form + key, headers: cookie).Status);
        }

        [Fact]
        public void PdfRoundTripReturnsTheBytesOnce()
        {
            byte[] pdf = { 0x25, 0x50, 0x44, 0xfb, 0xef, 0xbe };   // "%PD" and bytes whose base64 is "++++"
            string base64 = Convert.ToBase64String(pdf);
            Assert.Contains("+", base64);
            // A data URL whose '+' came through as ' ', as from a query string.
            var posted = Post(Form + "PostPdfFromBase64", "base64String", "data:application/pdf;base64," + base64.Replace('+', ' '), "cacheKey", "k1");
            var cookie = TokenCookie(posted.Headers);

            // A plain HttpWebRequest lets the body be read as raw bytes rather than text.
            var request = (HttpWebRequest)WebRequest.Create(Site.Url(Form + "GetPdfFromBase64?cacheKey=k1&outputFileName=a.pdf"));
            request.Headers.Add(cookie);
            using (var response = (HttpWebResponse)request.GetResponse())
            using (var bytes = new System.IO.MemoryStream())
            {
                response.GetResponseStream().CopyTo(bytes);
                Assert.Equal("application/pdf", response.ContentType);
                Assert.Contains("a.pdf", response.Headers["Content-Disposition"]);
                // The bytes match although each '+' arrived as ' ', so spaces are turned back into
                // '+' before decoding.
                Assert.Equal(pdf, bytes.ToArray());
            }
            Assert.Equal(404, Site.Send(Form + "GetPdfFromBase64?cacheKey=k1&outputFileName=a.pdf", headers: cookie).Status);
        }

        [Fact]
        public void LicenseFormCarriesThePostedValuesOnce()
        {
            const string get = "/Client/Modules/aras.innovator.core.License/GetLicenseForm?actionName=Activate&activationKey=K-1";
            // feature's '&' is sent as %26 and is expected back HTML-encoded in the page.
            var cookie = TokenCookie(Post("/Client/Modules/aras.innovator.core.License/PostLicenseForm", "actionName", "Activate", "activationKey", "K-1", "feature", "a&b").Headers);
            // A different activationKey gives 404, so the query must repeat the posted values.
            Assert.Equal(404, Site.Send(get.Replace("K-1", "K-2"), headers: cookie).Status);
            var page = Site.Send(get, headers: cookie);
            Assert.Contains("<input type=\"hidden\" name=\"feature\" value=\"a&amp;b\" />", page.Body);
            // Unlike the form page, the licence page is sent with no-cache.
            Assert.Contains("no-cache", page.Headers["Cache-Control"]);
            Assert.Equal(404, Site.Send(get, headers: cookie).Status);
        }

        [Fact]
        public void ModuleSolutionAndTestViewsRender()
        {
            // ServerConfig.xml names the WindowsAuth logon hook; it answers the banner from ClientLogon
            // (80px, winauth_banner.html) instead of UI-Tailoring's 50px banner.
            const string banner = "/Client/Modules/aras.innovator.core.MainWindow/Banner";
            // Group 1 is the src of the frame whose inline style sets an 80px height.
            var frame = Regex.Match(Site.Send(banner).Body, "src=\"([^\"]+)\" style=\"width: 100%; height: 80px\"").Groups[1].Value;
            Assert.EndsWith("winauth_banner.html", frame);
            // The frame's address, resolved from the view's own, opens a page.
            Assert.Equal(200, Site.Send(new Uri(new Uri(Site.Url(banner)), frame).AbsolutePath).Status);
            Assert.Contains("<title>PM</title>", Site.Send("/Client/Solutions/PM/Index").Body);

            var tests = Site.Send("/Client/Tests/Index?testName=BrowserInfoTest").Body;
            Assert.Contains("<title>Other: BrowserInfoTest</title>", tests);
            // All script src values in page order: BrowserInfo.js comes before the test script,
            // and both are under the salted path.
            var scripts = Regex.Matches(tests, "src=\"([^\"]+)\"").Cast<Match>().Select(m => m.Groups[1].Value).ToArray();
            Assert.Equal(new[] { "/Client/X-salt=std_1.0.0.0-X/javascript/BrowserInfo.js", "/Client/X-salt=std_1.0.0.0-X/Tests/TestCases/Other/BrowserInfoTest.js" }, scripts);
            // An unknown test name still renders, with nothing before the colon in the title.
            Assert.Contains("<title>: unknown</title>", Site.Send("/Client/Tests/Index?testName=unknown").Body);
        }

        [Fact]
        public void TimeZoneNamesMapBothWays()
        {
            Assert.Equal("America/Los_Angeles", Site.Send("/Client/TimeZone/GetOlsonTimeZoneName?windowsTimeZoneName=Pacific%20Standard%20Time").Body);
            Assert.Equal("W. Europe Standard Time", Site.Send("/Client/TimeZone/GetWindowTimeZoneName?olsonTimeZoneName=Europe/Berlin").Body);
            // An Olson name with no mapping makes the action answer 500.
            Assert.Equal(500, Site.Send("/Client/TimeZone/GetWindowTimeZoneName?olsonTimeZoneName=Nowhere/Atlantis").Status);
        }
    }
}
