/*
 * Connects to a SharePoint web through the Webs web service with the given credentials, and turns
 * the root web and its subwebs into SPSite objects so a site can be found by URL. The base URL is
 * normalised once by dropping a trailing slash, and GetSite applies the same rule before
 * comparing.
 */
using System;
using System.Collections;
using System.Linq;
using System.Net;
using System.Xml;
using Aras.Net;
using Aras.WebServices.Sharepoint;

namespace Aras.Tools
{
  public class SPConnector
  {
    private readonly string _baseUrl;
    private readonly ICredentials _credentials;

    public SPConnector(string url, ICredentials credential)
    {
      _baseUrl = EscapeUrl(url);
      _credentials = credential;
    }

    /// <summary>
    /// The root web always comes first. If listing subwebs is refused with 401, the list holds only
    /// the root; any other error propagates.
    /// </summary>
    public ArrayList GetSites()
    {
      var listToReturn = new ArrayList();
      using (Aras.WebServices.Sharepoint.Webs s = new Webs(_baseUrl))
      {
        // Authenticate
        s.Credentials = _credentials;
        SPSite rootSPSites = new SPSite(_credentials, s.GetWeb(_baseUrl));
        listToReturn.Add(rootSPSites);
        try
        {
          XmlNode listofWebs = s.GetWebCollection();
          foreach (XmlNode w in listofWebs.ChildNodes)
          {
            listToReturn.Add(new SPSite(_credentials, w));
          }
        }
        catch (WebException ex)
        {
          HttpWebResponse webResponse = ex.Response as HttpWebResponse;
          if (webResponse == null || webResponse.StatusCode != HttpStatusCode.Unauthorized)
            throw;
        }
      }
      return listToReturn;
    }

    public SPSite GetSite(string url)
    {
      url = EscapeUrl(url);
      ArrayList spsites = GetSites();
      // Comparison is upper-cased, so differences in case are ignored. Each call fetches the whole
      // list again.
      return spsites.Cast<SPSite>().FirstOrDefault(site => site.Url.ToUpperInvariant() == url.ToUpperInvariant());
    }

    internal static string EscapeUrl(string url)
    {
      if (url.EndsWith(@"/", StringComparison.OrdinalIgnoreCase))
        url = url.Remove(url.Length - 1);
      return url;
    }

    public override string ToString()
    {
      return _baseUrl;
    }
  }
}
