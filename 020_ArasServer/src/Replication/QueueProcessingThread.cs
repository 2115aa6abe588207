/*
 * Starts, once per application, a polling thread for each rnode element in the site's
 * replication.config, provided the config's status is enabled; each thread periodically POSTs a
 * ProcessReplicationQueue AML request and then a Logoff to the InnovatorServer.aspx URL derived
 * from the first request's URL. QueueProcessingMain must run first: it stores the HttpContext and
 * request cookies in statics that every later request reuses. Each thread gets a ThreadData
 * holding the site root path, the request URI and its rnode. Failures in a cycle go to a
 * per-database error log under the temp folder, and the loop keeps running. Threads stop only when
 * HasSubscription is 0.
 */
namespace Aras.Server.Replication
{
  using System;
  using System.IO;
  using System.Web;
  using System.Xml;
  using System.Text;
  using System.Threading;
  using System.Net;
  using Aras.Server.Core;
  using Aras.Utils;
  using Aras.VisualBasic.CompilerServices;
  using Aras.Net;

  public sealed class QueueProcessingThread
  {
    private const Int32 DefaultInterval = 60;
    private const String DefaultUser = "vadmin";
    private const String DefaultPassword = "vadmin";
    /// <summary>
    /// Only the value 0 is acted on here: each worker returns when it reads 0 at the top of its
    /// loop, while the initial -1 and any other value keep it polling.
    /// </summary>
    internal static Int32 HasSubscription = -1;
    internal static HttpContext cntx;
    private static bool _isInitialized;

    private QueueProcessingThread() {}

    public static void QueueProcessingMain(Object httpContext)
    {
      // The request context is kept in a static. The worker threads copy the cookies taken from
      // it when they are started.
      cntx = (HttpContext)httpContext;
      Uri url = cntx.Request.Url;

      // Don't activate the thread if it's a notificationserver instance.
      // The additional thread in the notificationserver instance causes the iis worker process
      // to never recyle on its own. Hope this is OK for now.
      if (url.AbsoluteUri.IndexOf("notificationserver", StringComparison.OrdinalIgnoreCase) > -1) { return; }

      string replConfigPath = cntx.Server.MapPath("replication.config");
      // Need double checking because file can be deleted at any time.
      if (!(File.Exists(replConfigPath))) { return; }

      // The lock makes concurrent first requests start the threads at most once, since
      // _isInitialized is read and set only inside it.
      lock (LockObj)
      {
        if (_isInitialized)
        {
          return;
        }

        // Captured once and shared by all threads; each cycle adds these cookies to the container
        // used for its requests.
        startupCookies = Aras.Utils.HttpUtilities.GetCookieCollectionFromRequest(cntx.Request, true);
        string physicalPath = cntx.Server.MapPath(".");
        // The trailing separator lets WriteReplicationErrorToLogFile append "temp" directly, e.g.
        // C:\site becomes C:\site\ and the log goes to C:\site\temp\error.replication.db.log.
        if (!physicalPath.EndsWith(Path.DirectorySeparatorChar.ToString(), StringComparison.OrdinalIgnoreCase))
        {
          physicalPath = physicalPath + Conversions.ToString(Path.DirectorySeparatorChar);
        }

        XmlDocument doc = Aras.Server.Core.XML.CreateNewXMLDocument();
        try
        {
          try
          {
            doc.Load(replConfigPath);
          }
          catch (Exception ex)
          {
            string error = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                         "Failed to load 'replication.config': {0}", ex.Message);
            // No rnode exists yet, so the log file name falls back to error.replication..log.
            WriteReplicationErrorToLogFile(error, new ThreadData(physicalPath, url, null));
            return; // cannot process the file in this case
          }

          // Check the status
          String fileXpath = doc.DocumentElement.GetAttribute("status");
          // Only a status of "enabled", in any letter case, starts threads; otherwise this
          // returns, and the finally block still marks the class initialized, so later calls do
          // not reread the file.
          if (string.IsNullOrEmpty(fileXpath) ||
              string.Compare(fileXpath, "enabled", StringComparison.OrdinalIgnoreCase) != 0)
          {
            return;
          }

          // Get the database list
          XmlNodeList nodes = doc.SelectNodes("//rnode");
          foreach (XmlNode node in nodes)
          {
            Thread thread = new Thread(new ParameterizedThreadStart(ThreadMain));
            // A foreground thread keeps the process running for as long as its endless loop lasts.
            thread.IsBackground = false;

            string name = "Vault Replication";
            string db = ((XmlElement)node).GetAttribute("db");
            if (db != null)
            {
              name += " - " + db;
            }
            thread.Name = name;
            thread.Start(new ThreadData(physicalPath, url, node));
          }
        }
        finally
        {
          // Runs on every exit path, including a failed load, so no later request retries the
          // startup.
          _isInitialized = true;
        }
      }
    }

    private static void ThreadMain(Object aData)
    {
      var data = (ThreadData)aData;
      int checkInterval = DefaultInterval;
      XmlAttribute interval = data.Rnode.Attributes["interval"];
      if (interval != null)
      {
        try
        {
          // Math.Abs turns a negative value such as "-30" into 30 seconds; an unparsable value
          // leaves the 60-second default.
          checkInterval = Math.Abs(int.Parse(interval.Value, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture));
        }
        catch
        {
        }
      }
      // Starting from DateTime.MinValue makes the first loop pass run a request immediately.
      DateTime lastRun = new DateTime();

      while (true)
      {
        if (HasSubscription == 0)
        {
          return;
        }

        DateTime now = System.DateTime.Now;
        // If it has been enough time since the last request, send a new one
        if ((now - lastRun).TotalSeconds > checkInterval)
        {
          // Remember the last run
          lastRun = now;

          try
          {
            // A missing db attribute is logged on every cycle instead of ending the thread,
            // because the catch below swallows the exception.
            if (data.Rnode.Attributes["db"] == null)
            {
              throw (new ReplicationException("QueueProcessingThread: Wrong format of repliation.config file - attribute 'db' is missing in the node " + data.Rnode.OuterXml));
            }
            SendQueueProcessingRequest(data);
          }
          catch (Exception ex)
          {
            WriteReplicationErrorToLogFile(ex.Message, data);
          }
        }

        // Seconds left until the next run: lastRun minus now is the negative time elapsed, so with
        // a 60-second interval and a 5-second cycle this gives -5 + 60 = 55. If the cycle took
        // longer than the interval, the result is not positive, and the loop runs again at once.
        int jobTime = checked(Conversions.ToInteger((lastRun - DateTime.Now).TotalSeconds) + checkInterval);

        if (jobTime > 0)
        {
          Thread.Sleep(checked(jobTime * 1000));
        }
      }
    }

    /// <summary>
    /// Per-thread, read-only inputs; it is also built without an rnode when the config cannot be
    /// loaded, for error logging only.
    /// </summary>
    private class ThreadData
    {
      internal readonly Uri Uri;

      internal readonly string RootPath;

      internal readonly XmlNode Rnode;

      internal ThreadData(string aPath, Uri aUri, XmlNode aRnode)
      {
        Uri = aUri;
        RootPath = aPath;
        Rnode = aRnode;
      }
    }

    private static readonly object LockObj = new object();

    private static CookieCollection startupCookies;

    private static void SendQueueProcessingRequest(ThreadData data)
    {
      // Get new cookie container
      ICookieContainerProvider ccProvider = CookieContainerProviderFactory.GetPerInstanceCookieContainerProvider();
      // The same provider is passed to both the queue request and the Logoff below, so both are
      // sent with the startup cookies.
      ccProvider.CookieContainer.Add(
          startupCookies
          );

      // Build AML
      // but first we need maximum batch size
      string maxBatch = ((XmlElement)data.Rnode).GetAttribute("max_batch");
      int nMaxBatch = QueueProcessingCycle.MaxBatchSize;
      if (!(string.IsNullOrEmpty(maxBatch)))
      {
        try
        {
          nMaxBatch = int.Parse(maxBatch, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture);
          // A zero, negative or unparsable max_batch falls back to
          // QueueProcessingCycle.MaxBatchSize; the vault_timeout below is handled the same way
          // with DefaultVaultTimeout.
          if (nMaxBatch <= 0) nMaxBatch = QueueProcessingCycle.MaxBatchSize;
        }
        catch { }
      }
      maxBatch = "max_batch='" + nMaxBatch.ToString(System.Globalization.CultureInfo.InvariantCulture) + "'";

      string maxPending = ((XmlElement)data.Rnode).GetAttribute("max_pending");
      if (!(string.IsNullOrEmpty(maxPending)))
      {
        // max_pending is passed through unparsed; when absent, its slot in the format string stays
        // empty. For example, max_batch="5" and vault_timeout="30" with no max_pending produce
        // <Item max_batch='5'  vault_timeout='30'/>.
        maxPending = "max_pending='" + maxPending + "'";
      }

      string vaultTimeout = ((XmlElement)data.Rnode).GetAttribute("vault_timeout");
      int nVaultTimeout = QueueProcessingCycle.DefaultVaultTimeout;
      if (!(string.IsNullOrEmpty(vaultTimeout)))
      {
        try
        {
          nVaultTimeout = int.Parse(vaultTimeout, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture);
          if (nVaultTimeout <= 0) nVaultTimeout = QueueProcessingCycle.DefaultVaultTimeout;
        }
        catch { }
      }
      vaultTimeout = "vault_timeout='" + nVaultTimeout.ToString(System.Globalization.CultureInfo.InvariantCulture) + "'";
      string n = String.Format(System.Globalization.CultureInfo.InvariantCulture,"<Item {0} {1} {2}/>", maxBatch, maxPending, vaultTimeout);
      // -1 is HttpWebRequest's infinite timeout, so queue processing may run as long as the server
      // needs. The Logoff passes 0, which SendRequest treats as "leave the default timeout".
      SendRequest(data, "ProcessReplicationQueue", n, ccProvider, -1);
      // If the queue request throws, this line is skipped, and the exception reaches ThreadMain's
      // log.
      SendRequest(data, "Logoff", "<logoff skip_unlock='1'/>", ccProvider, 0);
    }

    private static void SendRequest(ThreadData data, string soapAction, string aml, ICookieContainerProvider ccProvider, int timeout)
    {
      // Convert to bytes
      UTF8Encoding encoding = new UTF8Encoding();
      // The XML declaration is prepended so the body is sent as a UTF-8 document.
      String innovatorServerRequest = "<?xml version='1.0' encoding='utf-8' ?>" + aml;
      byte[] requestBytes = encoding.GetBytes(innovatorServerRequest);

      // Get authentication data
      XmlAttribute userAttr = data.Rnode.Attributes["user"];
      XmlAttribute pwdAttr = data.Rnode.Attributes["pwd"];

      String user = userAttr != null ? userAttr.Value : DefaultUser;
      String pwd = pwdAttr != null ? pwdAttr.Value : DefaultPassword;
      // The configured password, or the default when the pwd attribute is absent, is transformed
      // by these two calls before going into the AUTHPASSWORD header.
      pwd = IOM.Innovator.ScalcMD5(Aras.Server.Core.DBUTIL1.getpwd(pwd));

      // Get database to replicate from
      string database = data.Rnode.Attributes["db"].Value;

      // Find the request URL
      Uri requestUri = BuildRequestUrl(data.Uri);

      HttpWebRequest request = (HttpWebRequest)ApplicationRequestProvider.Instance.GetWebRequest(requestUri, ccProvider);

      request.Method = "POST";
      request.ContentLength = requestBytes.Length;
      request.ContentType = "text/xml";
      request.KeepAlive = false;
      // Only a nonzero argument overrides the request's default timeout.
      if (timeout != default(int))
      {
        request.Timeout = timeout;
      }

      // Add the SOAPAction and authentication information
      request.Headers.Add("SOAPAction", soapAction);
      request.Headers.Add("AUTHUSER", user);
      request.Headers.Add("AUTHPASSWORD", pwd);
      // The database name is URL-encoded before going into the header.
      request.Headers.Add("DATABASE", HttpUtility.UrlEncode(database));
      request.Headers.Add("LIKEVALIDATEUSER", "1");

      // Write the bytes to the request
      Stream requestStream = null;
      // If writing the body fails, the method returns without reading a response or throwing, so
      // nothing is logged for that request.
      try
      {
        requestStream = request.GetRequestStream();
        requestStream.Write(requestBytes, 0, requestBytes.Length);
      }
      catch
      {
        return;
      }
      finally
      {
        if (requestStream != null) requestStream.Close();
      }

      // Get the response
      StreamReader responseStream = null;
      WebResponse response = null;
      try
      {
        response = request.GetResponse();
        responseStream = new StreamReader(response.GetResponseStream());

        string result = responseStream.ReadToEnd();
        XmlDocument responseDom = Aras.Server.Core.XML.CreateNewXMLDocument();
        responseDom.LoadXml(result);
        // A SOAP Fault in either the SOAP 1.1 envelope namespace or no namespace becomes a
        // ReplicationException carrying the fault XML, which the caller's loop writes to the error
        // log.
        XmlNode faultNode = responseDom.SelectSingleNode("//*[local-name()='Fault' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]");
        if (null != faultNode)
        {
          throw (new ReplicationException(faultNode.OuterXml));
        }
      }
      finally
      {
        if (responseStream != null) responseStream.Close();
        if (response != null) response.Close();
      }
    }

    /// <summary>
    /// Examples: .../Server/InnovatorServer.aspx is returned unchanged, .../app/x.aspx becomes
    /// .../app/InnovatorServer.aspx, and .../app becomes .../app/InnovatorServer.aspx.
    /// </summary>
    private static Uri BuildRequestUrl(Uri originalUrl)
    {
      // Cut off the request from the original URL and add InnovatorServer.aspx
      if (originalUrl.AbsoluteUri.EndsWith("innovatorserver.aspx", StringComparison.OrdinalIgnoreCase))
      {
        return originalUrl;
      }
      string newUrl;
      if (originalUrl.AbsoluteUri.EndsWith(".aspx", StringComparison.OrdinalIgnoreCase))
      {
        int lastSlashPostion = originalUrl.AbsoluteUri.LastIndexOf("/", StringComparison.OrdinalIgnoreCase);
        newUrl = originalUrl.AbsoluteUri.Substring(0, lastSlashPostion + 1) + "InnovatorServer.aspx";
      }
      else
      {
        if (!originalUrl.AbsoluteUri.EndsWith("/", StringComparison.OrdinalIgnoreCase))
        {
          newUrl = originalUrl.AbsoluteUri + "/";
        }
        else
        {
          newUrl = originalUrl.AbsoluteUri;
        }
        newUrl = newUrl + "InnovatorServer.aspx";
      }

      return new Uri(newUrl);
    }

    private static void WriteReplicationErrorToLogFile(String err, ThreadData data)
    {
      // Each database gets its own log, named from the rnode's db attribute.
      string logName = (data.Rnode != null) ? ((XmlElement)data.Rnode).GetAttribute("db") + ".log" : ".log";
      var filename = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}temp{1}error.replication.{2}", data.RootPath, Path.DirectorySeparatorChar, logName);
      DateTime dt = DateTime.Now;
      // The message is prefixed with the local date and short time in the invariant culture, e.g.
      // "[01/31/2000 2:05 PM] : message".
      var error = String.Format(System.Globalization.CultureInfo.InvariantCulture, "[{0} {1}] : {2}", dt.ToShortDateString(), dt.ToShortTimeString(), err);
      using (FileStream fileStream = new FileStream(filename, FileMode.OpenOrCreate, FileAccess.Write))
      {
        // WriteRaw writes the text as is, with no XML escaping or declaration.
        XmlTextWriter tw = new XmlTextWriter(fileStream, System.Text.Encoding.UTF8);
        tw.WriteRaw(error);
        tw.Flush();
      }
    }
  }
}
