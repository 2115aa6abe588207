/*
 * Handles a file exchange request: it checks the request XML, then hands it to an uploader or a
 * downloader chosen by the root's action attribute. The constructor only rejects null arguments,
 * and all XML checks run at the start of TransferFile. Each transfer object gets MaxThreadCount
 * threads and is disposed when its transfer returns or throws.
 */
using System;
using System.Web;
using System.Xml;
using Aras.Server.FileExchange.DorteRo;

namespace Aras.Server.FileExchange.BelvoVo
{
   public class TruExchangeService
   {
      private const int MaxThreadCount = 5;

      private readonly HttpContext _httpContext;
      private readonly XmlDocument _inDom;

      public void TransferFile()
      {
         // Validation runs first, so the lookups below can assume the root node and its action
         // attribute exist.
         ValidateInputStream(_inDom);

         // The // search finds the FileExchange element at any depth.
         XmlNode rootNode = _inDom.SelectSingleNode("//" + VaultXml.ROOT_NODE_NAME);
         string action = rootNode.Attributes[VaultXml.ACTION_ATTR_NAME].Value.ToUpperInvariant();
         if (String.Equals(action, FileExchangeTxnType.Upload.ToString(), StringComparison.OrdinalIgnoreCase))
         {
            using (TruUploader uploader = new TruUploader(_httpContext, _inDom, MaxThreadCount))
            {
               uploader.UploadFiles();
            }
         }
         else if (action == FileExchangeTxnType.Download.ToString().ToUpperInvariant())
         {
            using (TruDownloader downloader = new TruDownloader(_httpContext, _inDom, MaxThreadCount))
            {
               downloader.DownloadFiles();
            }
         }
         else
            throw new ArgumentException("Not supported action in the request: " + _inDom.OuterXml);
      }

      public TruExchangeService(HttpContext httpContext, XmlDocument inDom)
      {
         if (httpContext == null)
            throw new ArgumentNullException("httpContext");
         if (inDom == null)
            throw new ArgumentNullException("inDom");

         _httpContext = httpContext;
         _inDom = inDom;
      }

      /// <summary>
      /// Throws ArgumentException for a missing root, service, action or transaction id, and
      /// NotSupportedException for an unknown service or action. Service and action are compared
      /// after upper-casing, so their case in the request does not matter.
      /// </summary>
      private static void ValidateInputStream(XmlNode xml)
      {
         XmlNode rootNode = xml.SelectSingleNode("//" + VaultXml.ROOT_NODE_NAME);
         if (rootNode == null)
            throw new ArgumentException("The specified XML must have root node named '" + VaultXml.ROOT_NODE_NAME + "'");

         XmlAttribute serviceAttr = rootNode.Attributes[VaultXml.SERVICE_ATTR_NAME];
         if (serviceAttr == null || String.IsNullOrEmpty(serviceAttr.Value))
            throw new ArgumentException(String.Format("The specified XML must have attribute named '{0}' set on the root node", VaultXml.SERVICE_ATTR_NAME));

         string service = serviceAttr.Value.ToUpperInvariant();
         if (!service.Equals("Aras.TelrivexTRUAras".ToUpperInvariant()))
            throw new NotSupportedException("The file exchange service '" + service + "' is currently not supported");

         XmlAttribute actionAttr = rootNode.Attributes[VaultXml.ACTION_ATTR_NAME];
         if (actionAttr == null || string.IsNullOrEmpty(actionAttr.Value))
            throw new ArgumentException("The specified XML must have attribute named 'action' set on the root node");

         string action = actionAttr.Value.ToUpperInvariant();
         if (!action.Equals(FileExchangeTxnType.Upload.ToString().ToUpperInvariant()) &&
             !action.Equals(FileExchangeTxnType.Download.ToString().ToUpperInvariant()))
            throw new NotSupportedException("The action '" + action + "' is not supported");

         XmlAttribute txnIdAttr = rootNode.Attributes[VaultXml.TXN_ID_ATTR_NAME];
         if (txnIdAttr == null || string.IsNullOrEmpty(txnIdAttr.Value))
            throw new ArgumentException("The specified XML must have attribute named '" + VaultXml.TXN_ID_ATTR_NAME + "' set on the root node");
      }
   }
}
