/*
 * Builds and reads the SOAP-style XML messages the server exchanges: an Envelope whose Body holds
 * a Result, a Message or a Fault, and the Item elements inside them. Static helpers build
 * envelopes, find or append child elements by name, and read or write item properties as child
 * elements that can carry an is_null attribute. MakeBody_Implementation clears the document before
 * building, so each envelope builder starts from an empty document. Fault writers put faultcode,
 * faultstring and a detail block into the Body, optionally with exception chains and stack traces.
 * The HasFault family and the fault getters read them back through the XPath constants declared at
 * the end of the class. Instance members reach call-context services through CCO to create items
 * with default values, resolve nested items, and load cached templates with placeholder
 * substitution.
 */
#nullable enable
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.Caching;
using System.Xml;
using System.Xml.XPath;

namespace Aras.Server.Core
{
	/// <summary>
	/// Represents an XML utility class.
	/// </summary>
	[SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "XML")]

	public class XML : CCProxy, IXml
	{
		/// <summary>
		/// Explicit IXml members forward unchanged to the internal or public instance methods of
		/// the same names, so callers that hold only the interface get the same behavior.
		/// </summary>
		XmlElement IXml.GetNotNullResponseItem(XmlDocument dom)
		{
			return GetNotNullResponseItem(dom);
		}
		XmlDocument IXml.GetTemplate(string template)
		{
			return GetTemplate(template);
		}
		XmlElement IXml.GetNotNullRequestItem(XmlDocument dom)
		{
			return GetNotNullRequestItem(dom);
		}
		void IXml.MakeResponseMessage(XmlDocument xmlDom, string msg)
		{
			MakeResponseMessage(xmlDom, msg);
		}
		string IXml.GetNotEmptyId(XmlElement item)
		{
			return GetNotEmptyId(item);
		}
		XmlElement IXml.CreateNewItem(ItemTypeInfo itemType, XmlDocument itemDom)
		{
			return CreateNewItem(itemType, itemDom);
		}

		/// <summary>
		/// The call context is handed to the base proxy; instance members later reach the cache,
		/// utilities, logger, error lookup and apply step through CCO.
		/// </summary>
		internal XML(CallContext callContext) : base(callContext) // DON'T DELETE!!!
		{
		}


		/// <summary>
		/// Replaces all of copyTo's content with a deep copy of copyFrom's root element, using the
		/// XmlElement overload below.
		/// </summary>
		internal static void CopyXmlDocument(XmlDocument copyTo, XmlDocument copyFrom)
		{
			XML.CopyXmlDocument(copyTo, copyFrom.DocumentElement);
		}

		internal static string GetNodeElement(XmlNode anode, string elementXPath)
		{
			return XML.GetNodeElement(anode, elementXPath, null);
		}

		/// <summary>
		/// Returns the text of the first node matched by elementXPath, or null when nothing
		/// matches. For an Item asked for "id", the id attribute wins over any id child element.
		/// When the match is an element that holds a nested Item, the nested Item's id attribute is
		/// returned instead of text, so &lt;owner&gt;&lt;Item id="A1"/&gt;&lt;/owner&gt; yields
		/// "A1".
		/// </summary>
		internal static string GetNodeElement(XmlNode anode, string elementXPath, XmlNamespaceManager nsManager)
		{
			XmlNode node = null;
			// A whole document is queried from its root element, so relative paths such as "id"
			// resolve against the top element.
			XmlDocument nd = anode as XmlDocument;
			if (nd != null)
			{
				node = nd.DocumentElement;
			}
			else
			{
				node = anode;
			}

			XmlAttribute attr;
			// This is a shortcut for the common case; if the id attribute is absent, the XPath
			// lookup below still tries an id child element.
			if (node.LocalName == "Item" && elementXPath == "id")
			{
				attr = node.Attributes["id"];
				if (attr != null)
					return attr.Value;
			}

			XmlNode resultNode = null;
			// The namespace manager matters only when the path uses prefixes; a prefixed path
			// without one makes SelectSingleNode throw.
			if (nsManager != null)
			{
				resultNode = node.SelectSingleNode(elementXPath, nsManager);
			}
			else
			{
				resultNode = node.SelectSingleNode(elementXPath);
			}

			if (resultNode == null)
				return null;

			if (resultNode.NodeType == XmlNodeType.Element)
			{
				// pb 287817
				// пришел элемент - если это ссылка то выбираем атрибут, если нет - текст
				XmlElement nid = (XmlElement)resultNode.SelectSingleNode("./Item");
				// With no nested Item, the element's InnerText is returned, which joins all
				// descendant text; attributes and text nodes fall through to the same InnerText at
				// the end.
				if (nid == null)
					return resultNode.InnerText;
				return nid.GetAttribute("id");
			}
			return resultNode.InnerText;

		}

		/// <summary>
		/// Deep-imports source into target and appends it under targetNode. targetNode must belong
		/// to target, because AppendChild rejects a node from another document.
		/// </summary>
		internal static void ImportNode(XmlNode source, XmlDocument target, XmlNode targetNode)
		{
			XmlNode node = target.ImportNode(source, true);
			targetNode.AppendChild(node);
		}


		/// <summary>
		/// RemoveAll first clears the existing root and any declaration, since a document may hold
		/// only one root element. The deep import makes this work even when copyFrom belongs to
		/// another document.
		/// </summary>
		internal static void CopyXmlDocument(XmlDocument copyTo, XmlElement copyFrom)
		{

			copyTo.RemoveAll();
			copyTo.AppendChild(copyTo.ImportNode(copyFrom, true));

		}

		/// <summary>
		/// Documents built through this factory get PreserveWhitespace; the string overload and
		/// GetTemplate reuse it.
		/// </summary>
		[SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "XML")]
		public static XmlDocument CreateNewXMLDocument()
		{
			XmlDocument xmlDOM = null;

			xmlDOM = Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument();

			//this will preserve indentation in outgoing xml
			xmlDOM.PreserveWhitespace = true;

			return xmlDOM;
		}

		[SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "XML")]
		public static XmlDocument CreateNewXMLDocument(string xmlString)
		{
			XmlDocument xmlDOM = null;

			xmlDOM = XML.CreateNewXMLDocument();
			xmlDOM.LoadXml(xmlString);
			return xmlDOM;
		}

		/// <summary>
		/// Creates new item and returns reference for root node of it.
		/// Also sets generated id to this node.
		/// </summary>
		/// <param name="cache">Instance with cachehed metadata.</param>
		/// <param name="itemTypeName">Item type name of item.</param>
		/// <param name="itemDom">Results and resulted item will be in this XmlDocument.</param>
		internal XmlElement CreateNewItem(Cache cache, string itemTypeName, XmlDocument itemDom)
		{
			// Resolves the item type by name and then delegates to the ItemTypeInfo overload,
			// which overwrites whatever itemDom held.
			ItemTypeInfo itemType = cache.GetItemTypeFromCache(CriteriaType.Name, itemTypeName);
			return CreateNewItem(itemType, itemDom);
		}

		/// <summary>
		/// Replaces itemDom's content with a new root Item for an add. It sets a new id, the type
		/// name, levels 0, isTemp 1 and doGetItem 0. It then writes a child element for each
		/// property whose default value is non-empty. Properties with a null or empty default get
		/// no element.
		/// </summary>
		internal XmlElement CreateNewItem(ItemTypeInfo itemType, XmlDocument itemDom)
		{
			// LoadXml discards the previous content, so the returned element is always the
			// document's new DocumentElement.
			itemDom.LoadXml("<Item/>");
			XmlElement item = itemDom.DocumentElement;
			item.SetAttribute("id", CCO.Utilities.NewId());
			item.SetAttribute("type", itemType.Name);
			item.SetAttribute("action", "add");
			item.SetAttribute("levels", "0");
			item.SetAttribute("isTemp", "1");
			item.SetAttribute("doGetItem", "0");
			PropertiesList properties = itemType.GetProperties(CCO.Cache);
			// An empty property list leaves the Item with its attributes only.
			for (int index = 0; index <= (properties.Count - 1); index++)
			{
				PropertyInfo property = properties[index];
				if (!string.IsNullOrEmpty(property.Default_value))
				{
					SetItemProperty(item, property.Name, property.Default_value);
				}
			}
			return item;
		}

		/// <summary>
		/// Reads the request Item only to learn its type. It then rebuilds itemDom as a new Item of
		/// that type and copies that Item into a fresh envelope Result in responseDom. The original
		/// request content in itemDom is overwritten and cannot be read after this call.
		/// </summary>
		internal void NewItem(XmlDocument itemDom, XmlDocument responseDom)
		{
            XmlElement item = CCO.XML.GetNotNullRequestItem(itemDom);
			ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(item);
            CCO.XML.CreateNewItem(itemType, itemDom);
			// MakeBordersImplementation clears responseDom and returns its empty Result. The
			// import is required because the new Item belongs to itemDom.
			XmlElement xmlElementFromDoc = XML.MakeBordersImplementation(responseDom);
			xmlElementFromDoc.AppendChild(responseDom.ImportNode(CCO.XML.GetNotNullResponseItem(itemDom), true));
		}

		/// <summary>
		/// Builds a new relationship item of the named type in responseDom. With a sourceItem, a
		/// copy is appended under the source's Relationships element and that copy is returned;
		/// otherwise the element owned by responseDom is returned.
		/// </summary>
		internal XmlElement CreateNewRelationship(string itemTypeName, XmlElement? sourceItem, string? relatedItemId, XmlDocument responseDom)
		{
			RelationshipTypeInfo relType = CCO.Cache.GetRelTypeInfoFromCache(CriteriaForRelationshipType.Name, itemTypeName);
			string relatedItemType = "";
			if (!string.IsNullOrEmpty(relType.Related_itemtype_name))
			{
				relatedItemType = relType.Related_itemtype_name;
			}
			XmlElement relItem = CCO.XML.CreateNewItem(CCO.Cache, itemTypeName, responseDom);
			// An explicit related id takes precedence. A nested new related Item is built only
			// when no id is given and the relationship type names a related item type.
			if(!string.IsNullOrEmpty(relatedItemId))
			{
				SetItemProperty(relItem, "related_id", relatedItemId);
			}
			else if (!string.IsNullOrEmpty(relatedItemType))
			{
				// CreateNewItem reloads responseDom, so the relationship element stops being its
				// root here. It is still owned by responseDom, which is what lets the new Item be
				// nested inside it.
				XmlElement relatedItem = CCO.XML.CreateNewItem(CCO.Cache, relatedItemType, responseDom);
				// An empty value still creates the related_id element, which gives the nested Item
				// a parent.
				SetItemProperty(relItem, "related_id", "");
				relItem.SelectSingleNode("related_id").AppendChild(relatedItem);
			}
			// RelationshipType items also get a new ItemType flagged is_relationship, nested under
			// relationship_id, and take source_id from the source item when one is given.
			if (itemTypeName == "RelationshipType")
			{
				XmlElement itType = CCO.XML.CreateNewItem(CCO.Cache, "ItemType", responseDom);
				SetItemProperty(itType, "is_relationship", "1");
				relItem.SelectSingleNode("relationship_id").AppendChild(itType);

				if (sourceItem != null)
				{
					SetItemProperty(relItem, "source_id", sourceItem.GetAttribute("id"));
				}
			}

			// ImportNode makes a copy in the source item's document, so the returned element is
			// that copy. Later edits to it change the source item, not responseDom.
			if (sourceItem != null)
			{
				XmlNode rels = XML.AppendNewElementIfNotExist(sourceItem, "Relationships");
				relItem = (XmlElement)rels.AppendChild(rels.OwnerDocument.ImportNode(relItem, true));
			}

			return relItem;
		}

		/// <summary>
		/// Method which appends relationship item to target node ("Relationships" child created if not exist)
		/// </summary>
		internal static void AddRelationship(XmlNode relationship, XmlNode targetNode)
		{
			// Appends a deep copy of relationship, imported into targetNode's document, under the
			// Relationships child. That child is created first when it is missing.
			XmlNode relationships = targetNode.SelectSingleNode("Relationships");
			if (relationships == null)
			{
				relationships = targetNode.AppendChild(targetNode.OwnerDocument.CreateElement("Relationships"));
			}
			XML.ImportNode(relationship, relationships.OwnerDocument, relationships);
		}

		/// <summary>
		/// relationship must be a direct child of the Relationships element, or RemoveChild throws.
		/// With no Relationships child, nothing happens. A Relationships element left empty is
		/// removed so the item carries no empty container.
		/// </summary>
		internal static void RemoveRelationship(XmlNode relationship, XmlNode targetNode)
		{
			XmlNode relationships = targetNode.SelectSingleNode("Relationships");
			if (relationships == null)
			{
				return;
			}

			relationships.RemoveChild(relationship);

			if (!relationships.HasChildNodes)
			{
				targetNode.RemoveChild(relationships);
			}
		}


		/// <summary>
		/// Every fault writer goes through SetErrorMessageImplementation, which rebuilds xmlDom as
		/// an envelope holding only the Fault, so any earlier content is lost.
		/// </summary>
		internal static void SetErrorMessage(XmlDocument xmlDom, XmlQualifiedName faultCode, string faultString)
		{
			XML.SetErrorMessageImplementation(xmlDom, faultCode.ToString(), faultString, null, null);
		}


		internal static void SetErrorMessage(XmlDocument xmlDom, XmlQualifiedName faultCode, string faultString, string legacyFaultString)
		{
			XML.SetErrorMessageImplementation(xmlDom, faultCode.ToString(), faultString, legacyFaultString, null);
		}


		/// <summary>
		/// Builds a general server fault from an exception. A legacy string such as
		/// "System.IO.IOException exception during save in mscorlib" is built only when
		/// actionDescription is non-empty. Otherwise it stays null and no legacy_faultstring
		/// element is written.
		/// </summary>
		internal static void SetErrorMessage(XmlDocument faultDom, Exception e, string? actionDescription)
		{
			string legacyFaultString;
			if (string.IsNullOrEmpty(actionDescription))
			{
				legacyFaultString = null;
			}
			else
			{
				legacyFaultString = e.GetType().FullName + " exception during " + actionDescription + " in " + e.Source;
			}
			XML.SetErrorMessage(faultDom, FaultCodes.Aras_GeneralServerFault, e.Message, legacyFaultString, e);
		}


		/// <summary>
		/// After the standard fault is built, the exception and its chain of inner exceptions are
		/// appended under detail as nested elements in the fault namespace. exception is read
		/// unconditionally, so callers pass a non-null one. Its stack trace is used only when the
		/// application's SetErrorMessageStackTrace setting is on.
		/// </summary>
		internal static void SetErrorMessage(XmlDocument xmlDom, XmlQualifiedName faultCode, string faultString, string legacyFaultString, Exception exception)
		{
			string stackTrace;
			if (InnovatorApplication.SetErrorMessageStackTrace)
			{
				stackTrace = exception.StackTrace;
			}
			else
			{
				stackTrace = null;
			}
			XML.SetErrorMessageImplementation(xmlDom, faultCode.ToString(), faultString, legacyFaultString, stackTrace);

			// Finds the detail element that the implementation just created, so the exception
			// chain can be attached beneath it.
			XmlNode detailNode = xmlDom.SelectSingleNode(XML.EnvelopeBodyFaultDetailXPath);
			XmlElement exceptionElement = xmlDom.CreateElement(XML.ArasFaultNamespace, "exception", XML.ArasFaultUri);
			ExceptionToXml(exceptionElement, exception);
			detailNode.AppendChild(exceptionElement);
			InnerExceptionToXml(exception.InnerException, exceptionElement);
		}

		/// <summary>
		/// Recurses down InnerException and nests each level inside the previous one. A chain A, B,
		/// C yields exception(A)/innerException(B)/innerException(C), and recursion stops at the
		/// first null.
		/// </summary>
		private static void InnerExceptionToXml(Exception innerException, XmlNode contextNode)
		{
			if (innerException == null)
				return;
			XmlElement innerExceptionElement = contextNode.OwnerDocument.CreateElement(XML.ArasFaultNamespace, "innerException", XML.ArasFaultUri);
			ExceptionToXml(innerExceptionElement, innerException);
			contextNode.AppendChild(innerExceptionElement);
			InnerExceptionToXml(innerException.InnerException, innerExceptionElement);
		}

		/// <summary>
		/// Message and type name are always recorded; the stack trace is added only when the
		/// application setting allows it.
		/// </summary>
		private static void ExceptionToXml(XmlElement contextNode, Exception exception)
		{
			contextNode.SetAttribute("af:message", exception.Message);
			contextNode.SetAttribute("af:type", exception.GetType().FullName);
			if (InnovatorApplication.SetErrorMessageStackTrace)
			{
				contextNode.SetAttribute("af:stackTrace", exception.StackTrace);
			}
		}

		/// <summary>
		/// A null document is silently ignored, and a null faultString throws. Otherwise the
		/// document is rebuilt as Envelope/Body/Fault with faultcode, faultstring and detail. The
		/// fault string appears twice, in faultstring and in detail/legacy_detail.
		/// legacy_faultstring is added only for a non-empty legacy string. With stack traces
		/// enabled and none supplied, the current call stack is recorded instead.
		/// </summary>
		protected static void SetErrorMessageImplementation(XmlDocument xmlDom, string faultCode, string faultString, string legacyFaultString, string stackTrace)
		{
			if (xmlDom == null)
			{
				return;
			}
			if (faultString == null)
			{
				throw new NotImplementedException("faultString");
			}

			// MakeBody_Implementation clears the document, so the fault replaces any result or
			// message already there.
			XmlElement bodyNode = XML.MakeBody_Implementation(xmlDom);

			XmlElement faultNode = (XmlElement)bodyNode.AppendChild(xmlDom.CreateElement(XML.SoapNamespace, "Fault", XML.SoapEnvUri));
			faultNode.SetAttribute("xmlns:af", XML.ArasFaultUri);
			XmlNode faultCodeNode = XML.AppendNewNode(faultNode, "faultcode");
			XmlNode faultStringNode = XML.AppendNewNode(faultNode, "faultstring");
			XmlNode detailsNode = XML.AppendNewNode(faultNode, "detail");

			faultCodeNode.InnerText = faultCode;
			faultStringNode.AppendChild(xmlDom.CreateCDataSection(faultString.Replace("]]>", "]]<![CDATA[<")));

			XmlNode legacyDetailNode = detailsNode.AppendChild(xmlDom.CreateElement(XML.ArasFaultNamespace, "legacy_detail", XML.ArasFaultUri));
			legacyDetailNode.AppendChild(xmlDom.CreateCDataSection(faultString.Replace("]]>", "]]<![CDATA[<")));

			if (!string.IsNullOrEmpty(legacyFaultString))
			{
				XmlNode legacyFaultstringNode = detailsNode.AppendChild(xmlDom.CreateElement(XML.ArasFaultNamespace, "legacy_faultstring", XML.ArasFaultUri));
				legacyFaultstringNode.AppendChild(xmlDom.CreateCDataSection(legacyFaultString.Replace("]]>", "]]<![CDATA[<")));
			}

			if (InnovatorApplication.SetErrorMessageStackTrace)
			{
				if (string.IsNullOrEmpty(stackTrace))
				{
					stackTrace = Environment.StackTrace;
				}
				XML.SetErrorStackTrace(xmlDom, detailsNode, stackTrace);
			}
		}


		/// <summary>
		/// Reuses an existing legacy_faultactor in the fault namespace when there is one, matching
		/// by local name and namespace URI so the prefix does not matter, and overwrites its text.
		/// Otherwise it appends a new one.
		/// </summary>
		private static void SetErrorStackTrace(XmlDocument faultDom, XmlNode detailNode, string stackTrace)
		{
			XmlNode legacyFaultActorNode = detailNode.SelectSingleNode("*[local-name()='legacy_faultactor' and namespace-uri()='http://www.aras.com/InnovatorFault']");
			if (legacyFaultActorNode == null)
			{
				legacyFaultActorNode = detailNode.AppendChild(faultDom.CreateElement(XML.ArasFaultNamespace, "legacy_faultactor", XML.ArasFaultUri));
			}
			legacyFaultActorNode.InnerText = stackTrace;
		}

		/// <summary>
		/// Rebuilds xmlDom as an envelope whose Body holds an element named after the request's
		/// SOAPACTION header plus "Response", with a Result child carrying msg. An action that
		/// resolves to DoThing gives Body/DoThingResponse/Result. An action that is not a valid XML
		/// name makes CreateElement throw.
		/// </summary>
		public void MakeResponseMessage(XmlDocument xmlDom, string msg)
		{
			if (xmlDom == null)
			{
				throw new ArgumentNullException("xmlDom");
			}
			if (msg == null)
			{
				throw new ArgumentNullException("msg");
			}
			XmlElement bodyNode = XML.MakeBody_Implementation(xmlDom);
			string soapAction = XML.FormatSoapActionForResponse(Utilities.TransformSoapActionStyle((CCO.Utilities.HTTP_GETVAR("SOAPACTION"))));
			XmlNode responceNode = XML.AppendNewNode(bodyNode, soapAction + "Response");
			XmlElement resultNode = XML.AppendNewNode(responceNode, "Result");
			resultNode.InnerText = msg;
		}

		/// <summary>
		/// Removes double quotes (char 34). For an absolute URI it then keeps only the text after
		/// the last '/', so a quoted absolute URI ending in /DoThing becomes DoThing. A plain name
		/// passes through unchanged, and null is returned as null.
		/// </summary>
		static string FormatSoapActionForResponse(string soapaction)
		{
			if (soapaction is null)
				return soapaction;
			if (soapaction.Contains((char)34))
			{
				soapaction = soapaction.Replace(((char)34).ToString(), "");
			}
			if (Uri.IsWellFormedUriString(soapaction, UriKind.Absolute))
			{
				soapaction = soapaction.Split('/').Last();
			}
			return soapaction;
		}

		/// <summary>
		/// Rebuilds xml as Envelope/Body/Result, puts id into a Result/id child, and returns that
		/// id element.
		/// </summary>
		public static XmlNode MakeResponseId(XmlDocument xml, string id)
		{
			if (xml == null)
				throw new ArgumentNullException("xml");

			XmlElement borderNode = XML.MakeBordersImplementation(xml);
			XmlNode idNode = XML.AppendNewNode(borderNode, "id");
			idNode.InnerText = id;
			return idNode;
		}

		/// <summary>
		/// Rebuilds the document as an empty SOAP envelope and returns its Body. The boolean
		/// overload can also declare the i18n prefix on Envelope.
		/// </summary>
		public XmlElement MakeBody(XmlDocument xmlDom)
		{
			if (xmlDom == null)
				throw new ArgumentNullException("xmlDom");
			return MakeBody(xmlDom, false);
		}

		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		public XmlElement MakeBody(XmlDocument xmlDom, bool useI18NNamespace)
		{
			if (xmlDom == null)
				throw new ArgumentNullException("xmlDom");
			return XML.MakeBody_Implementation(xmlDom, useI18NNamespace);
		}

		private static XmlElement MakeBody_Implementation(XmlDocument xmlDom)
		{
			return XML.MakeBody_Implementation(xmlDom, false);
		}


		/// <summary>
		/// RemoveAll drops everything, including any declaration, so every builder that goes
		/// through here discards prior content. Envelope and Body use the SOAP-ENV prefix in the
		/// SOAP envelope namespace.
		/// </summary>
		private static XmlElement MakeBody_Implementation(XmlDocument xmlDom, bool useI18NNamespace)
		{
			xmlDom.RemoveAll();
			XmlElement env = (XmlElement)xmlDom.AppendChild(xmlDom.CreateElement(XML.SoapNamespace, "Envelope", XML.SoapEnvUri));
			if (useI18NNamespace)
				env.SetAttribute("xmlns:i18n", "http://www.aras.com/I18N");
			return (XmlElement)env.AppendChild(xmlDom.CreateElement(XML.SoapNamespace, "Body", XML.SoapEnvUri));
		}

		internal static void SetMessage(XmlDocument outDom, string key, string value)
		{
			XmlElement messageEvent;
			if (XML.HasAnyFault(outDom))
			{
				XmlElement faultDetail = (XmlElement)outDom.SelectSingleNode(XML.EnvelopeBodyFaultDetailXPath);
				if (faultDetail == null)
					return;
				messageEvent = (XmlElement)faultDetail.SelectSingleNode(string.Format(CultureInfo.InvariantCulture, "message[@key='{0}']", key));
				if (messageEvent == null)
				{
					messageEvent = (XmlElement)faultDetail.AppendChild(outDom.CreateElement("message"));
					messageEvent.SetAttribute("key", key);
				}

				messageEvent.SetAttribute("value", value);
			}
			else
			{
				// The envelope Body must already exist; GetMessageNode creates only the Message
				// element beneath it.
				XmlElement messageNode = XML.GetMessageNode(outDom);
				messageEvent = (XmlElement)messageNode.SelectSingleNode(String.Format(CultureInfo.InvariantCulture, "event[@name='{0}']", key));
				if (messageEvent == null)
				{
					messageEvent = XML.AppendNewNode(messageNode, "event");
				}
				messageEvent.SetAttribute("name", key);
				messageEvent.SetAttribute("value", value);
			}
		}

		/// <summary>
		/// Returns Body/Message, creating Message when absent; the Body itself is never created
		/// here.
		/// </summary>
		internal static XmlElement GetMessageNode(XmlDocument outDom)
		{
			XmlElement bodyNode = (XmlElement)outDom.SelectSingleNode(XML.EnvelopeBodyXPath);
			XmlElement messageNode = XML.AppendNewElementIfNotExist(bodyNode, "Message");

			return messageNode;
		}

		[SuppressMessage("Microsoft.Naming", "CA1702:CompoundWordsShouldBeCasedCorrectly", MessageId = "SelectOr")]
		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		public XmlElement SelectOrAppendMessage(XmlDocument xmlDom)
		{
			if (xmlDom == null)
				throw new ArgumentNullException("xmlDom");

			XmlElement bodyNode = (XmlElement)xmlDom.SelectSingleNode(XML.EnvelopeBodyXPath);
			if (bodyNode == null)
				return null;
			return XML.AppendNewElementIfNotExist(bodyNode, "Message");
		}

		/// <summary>
		/// Builds a fresh envelope and returns an empty Body/Result element for callers to fill.
		/// </summary>
		internal static XmlElement MakeBordersImplementation(XmlDocument xmlDom, bool useI18NNamespace)
		{
			XmlElement bodyNode = XML.MakeBody_Implementation(xmlDom, useI18NNamespace);
			return XML.AppendNewNode(bodyNode, "Result");
		}

		internal static XmlElement MakeBordersImplementation(XmlDocument xmlDom)
		{
			return XML.MakeBordersImplementation(xmlDom, false);
		}

		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
		public void SetResult(ref XmlDocument xmlDom, ref string resultText)
		{
			XML.SetResultInternal(xmlDom, resultText);
		}

		/// <summary>
		/// Replaces the text of an existing Body/Result, which also removes its child elements.
		/// When no Result exists, the call changes nothing.
		/// </summary>
		internal static void SetResultInternal(XmlDocument xmlDom, string resultText)
		{
			if (xmlDom == null)
				throw new ArgumentNullException("xmlDom");

			XmlNode resultNode = xmlDom.SelectSingleNode(XML.EnvelopeBodyResultXPath);
			if (resultNode != null)
			{
				resultNode.InnerText = resultText;
			}
		}


		//item related functions

		//Removes elementName property, including its child nodes
		// returns _true if the node was removed_
		internal static bool RemoveItemProperty(XmlElement node, string name)
		{
			bool isRemoved = false;

			// name is an XPath, so only the first match is removed. A path can reach deeper than a
			// direct child, which is why the node is removed from its own parent.
			XmlNode removeNode = node.SelectSingleNode(name);
			if (removeNode == null)
			{
				isRemoved = false;
			}
			else
			{
				removeNode.ParentNode.RemoveChild(removeNode);
				isRemoved = true;
			}

			return isRemoved;

		}

		/// <summary>
		/// The name is first rewritten by ReplaceSpecialCharsToUnicode, and the same rewritten name
		/// serves as the XPath lookup and as the new element's name. Only the first match counts,
		/// and a new element goes last among node's children.
		/// </summary>
		internal static XmlElement AppendNewElementIfNotExist(XmlNode node, string nodeName)
		{
			nodeName = ReplaceSpecialCharsToUnicode(nodeName);
			XmlElement result = (XmlElement)node.SelectSingleNode(nodeName);
			if (result == null)
			{
				result = XML.AppendNewNode(node, nodeName);
			}
			return result;
		}

		/// <summary>
		/// Writes a minimal response: an envelope Result holding one Item that carries only type
		/// and id.
		/// </summary>
		internal static void InitNotDoGetItemResponse(XmlDocument outDom, string type, string itemId)
		{
			XmlNode borderResultNode = XmlProxy.MakeBorders(outDom);
			XmlElement itemElement = XML.AppendNewNode(borderResultNode, "Item");
			itemElement.SetAttribute("type", type);
			itemElement.SetAttribute("id", itemId);
		}

		/// <summary>
		/// Scans the characters of the input. Each one that is a key in Constants.SpecialCharacters
		/// has every occurrence in the string replaced by its mapped value.
		/// </summary>
		private static string ReplaceSpecialCharsToUnicode(string str)
		{
			char[] chars = str.ToCharArray();
			for (int i = 0; i <= (chars.Length - 1); i++)
			{
				if (Constants.SpecialCharacters.ContainsKey(chars[i].ToString()))
				{
					str = str.Replace(chars[i].ToString(), Constants.SpecialCharacters[chars[i].ToString()]);
				}
			}

			return str;
		}

		/// <summary>
		/// Creates an unqualified element in the node's document, or in node itself when node is
		/// the document, and appends it as the last child. The new child is returned.
		/// </summary>
		internal static XmlElement AppendNewNode(XmlNode node, string nodeName)
		{
			XmlElement result = null;
			XmlDocument owner = node.OwnerDocument;
			if (owner == null)
				owner = (XmlDocument)node;
			if (owner != null)
				result = owner.CreateElement(nodeName);

			node.AppendChild(result);

			return result;
		}


		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#")]
		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
		[SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
		public static bool IsItemPropertyNull(ref XmlElement node, ref string elementName)
		{
			return XML.IsItemPropertyNullInternal(node, elementName);
		}

		/// <summary>
		/// Returns true only when the property element exists, has is_null="1" and has empty text.
		/// A missing property counts as not null, and is_null="1" with text present also reads as
		/// false. A null node throws.
		/// </summary>
		internal static bool IsItemPropertyNullInternal(XmlElement node, string elementName)
		{
			if (node == null)
				throw new ArgumentNullException("node");

			XmlNode n = node.SelectSingleNode(elementName);
			if (n == null)
			{
				return false;
			}

			XmlAttribute isNull = n.Attributes["is_null"];
			if (isNull != null && isNull.Value == "1")
			{
				return String.IsNullOrEmpty(n.InnerText);
			}

			return false;

		}


		internal static bool ItemPropertyExists(XmlNode item, string propertyXPath)
		{
			return item.SelectSingleNode(propertyXPath) != null;
		}


		/// <summary>
		/// Returns the property node or null and sets isNull by the same rule as
		/// IsItemPropertyNullInternal. A missing node resets isNull to false, so the caller's
		/// previous value never survives.
		/// </summary>
		internal static XmlNode GetNodeIfExists(XmlElement node, string elementName, ref bool isNull)
		{
			XmlNode n = node.SelectSingleNode(elementName);
			if (n == null)
			{
				isNull = false;
			}
			else
			{
				XmlAttribute isNullAttributeNode = n.Attributes["is_null"];
				isNull = isNullAttributeNode != null && isNullAttributeNode.Value == "1" && string.IsNullOrEmpty(n.InnerText);
			}
			return n;
		}


		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
		public static void SetItemPropertyNull(ref XmlElement node, ref string element, bool setNullFlag)
		{
			XML.SetItemPropertyNullInternal(node, element, setNullFlag);
		}

		/// <summary>
		/// Creates the property when missing and always empties its text. Even with setNullFlag
		/// false, the result is an empty value marked is_null="0".
		/// </summary>
		public static void SetItemPropertyNullInternal(XmlElement node, string element, bool setNullFlag)
		{
			XmlElement n = XML.AppendNewElementIfNotExist(node, element);
			n.InnerText = "";
			if (setNullFlag)
			{
				n.SetAttribute("is_null", "1");
			}
			else
			{
				n.SetAttribute("is_null", "0");
			}
		}

		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		public string GetItemProperty(XmlNode node, string elementXPath)
		{
			return XML.GetNodeElement(node, elementXPath);
		}

		/// <summary>
		/// Creates or reuses the first matching child and replaces its content with value as text.
		/// Setting InnerText removes any nested Item, which turns a reference into plain text.
		/// </summary>
		internal static XmlElement SetItemProperty(XmlElement node, string name, string value)
		{
			XmlElement result = XML.AppendNewElementIfNotExist(node, name);
			result.InnerText = value;
			return result;
		}

		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		public void SetItemPropertyAttribute(XmlElement item, string propertyName, string attribute, string value)
		{
			XmlElement val = XML.AppendNewElementIfNotExist(item, propertyName);
			val.SetAttribute(attribute, value);
		}

		[SuppressMessage("Microsoft.Naming", "CA1704:IdentifiersShouldBeSpelledCorrectly", MessageId = "Rel")]
		public string GetRelId(XmlElement parentItem, string tagName)
		{
			if (parentItem == null)
			{
				throw new ArgumentNullException("parentItem");
			}
			if (tagName == null)
			{
				throw new ArgumentNullException("tagName");
			}
			XmlElement insertedItem = (XmlElement)parentItem.SelectSingleNode(tagName + "/Item");
			if (insertedItem == null)
			{
				return XML.GetNodeElement(parentItem, tagName);
			}

			// These actions needed because ApplyItem() hasn't any additional connections, which needed in some situations.
			// Some KBs have TriggerDB_Information_Optimization.js trigger, which has this_.getProperty("keyed_name") expression.
			// And by default inner item doesn't have keyed_name combined property in its DOM. So inner item and its new parent
			// becomes without needed property.
			AddItemProxy.AddItemImplementationAdditionalInfo addInfo = new(); // CA2000: object does not contains Dispose() method.
			if (parentItem.HasAttribute("id"))
			{
				addInfo.SourceItemId = parentItem.GetAttribute("id");
			}
			if (parentItem.HasAttribute("related_id") && string.Equals(parentItem.GetAttribute("type"), "RelationshipType", StringComparison.Ordinal))
			{
				insertedItem.SetAttribute("related_id", parentItem.GetAttribute("related_id"));
			}

			XmlDocument itemDom = XML.CreateNewXMLDocument();
			XmlDocument responseDom = XML.CreateNewXMLDocument();
			itemDom.AppendChild(itemDom.ImportNode(insertedItem, true));
			CCO.ApplyItem.ApplyItem(ref itemDom, addInfo, ref responseDom);
			// A fault with code 0 is first recoded as a general server fault, so the thrown
			// exception carries a non-zero code.
			if (XML.HasAnyFault(responseDom))
			{
				if (XML.HasZeroFault(responseDom))
				{
					XML.SetFaultCode(responseDom, FaultCodes.Aras_GeneralServerFault);
				}
				throw new InnovatorServerException(responseDom);
			}

			string strRel = null;
			// Prefers the id attribute of the first Item anywhere in the response. Failing that,
			// it takes the text of the first id element, and an empty string when neither exists.
			XmlElement resItem = (XmlElement)(responseDom.SelectSingleNode("//Item"));
			if (resItem == null)
			{
				strRel = XML.GetNodeElement(responseDom.DocumentElement, "//id");
				if (strRel == null)
				{
					strRel = "";
				}
			}
			else
			{
				strRel = resItem.GetAttribute("id");
			}

			insertedItem.SetAttribute("id", strRel);
			insertedItem.SetAttribute("action", "skip");
			return strRel;
		}


		//faults

		internal static string GetFaultStringInternal(XmlDocument dom)
		{
			if (dom == null)
			{
				throw new ArgumentNullException("dom");
			}
			XmlNode faultNode = dom.SelectSingleNode(XML.EnvelopeBodyFaultXPath + "/faultstring");
			if (faultNode == null)
			{
				return "";
			}
			return faultNode.InnerText;
		}

		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		public bool HasFault(XmlDocument dom, bool ignoreZeroFaultCode)
		{

			if (ignoreZeroFaultCode)
			{
				return XML.HasNonZeroFault(dom);
			}
			else
			{
				return XML.HasAnyFault(dom);
			}

		}


		/// <summary>
		/// Prefixes are ignored: Envelope, Body and Fault match by local name, in the SOAP envelope
		/// namespace or in no namespace.
		/// </summary>
		internal static bool HasAnyFault(XmlDocument dom)
		{
			return dom.SelectSingleNode(XML.EnvelopeBodyFaultXPath) != null;
		}


		/// <summary>
		/// A Fault with no faultcode element satisfies neither the zero nor the non-zero test,
		/// because XPath comparisons against an empty node-set are false.
		/// </summary>
		internal static bool HasNonZeroFault(XmlDocument dom)
		{
			return dom.SelectSingleNode(EnvelopeBodyXPath + "/" + FaultXPath + "[faultcode!='0']") != null;
		}


		internal static bool HasZeroFault(XmlDocument dom)
		{
			return dom.SelectSingleNode(EnvelopeBodyXPath + "/" + FaultXPath + "[faultcode='0']") != null;
		}

		/// <summary>
		/// Compares the fault code text in binary mode with the string form of the
		/// delete-item-in-use code. A missing fault gives "" and therefore false.
		/// </summary>
		internal static bool IsItemCannotBeDeletedBecauseItIsUsedFault(XmlDocument faultDom)
		{
			string fcode = XML.GetFaultCodeAsAString(faultDom);

			return (Aras.VisualBasic.CompilerServices.Operators.CompareString(fcode, FaultCodes.DeleteItem_ItemIsUsed.ToString(), false) == 0);
		}

		/// <summary>
		/// Prefers faultstring, falls back to all text under detail, and returns "" when neither
		/// exists.
		/// </summary>
		internal static string GetHumanReadableFaultMessage(XmlDocument faultDom)
		{
			XmlNode faultstring = faultDom.SelectSingleNode(XML.EnvelopeBodyFaultXPath + "/faultstring");
			if (faultstring == null)
			{
				faultstring = faultDom.SelectSingleNode(XML.EnvelopeBodyFaultDetailXPath);
				if (faultstring == null)
					return "";
			}
			return faultstring.InnerText;
		}

		protected static string GetFaultCodeAsAString(XmlDocument dom)
		{
			if (dom == null)
			{
				throw new ArgumentNullException("dom");
			}
			XmlNode faultNode = dom.SelectSingleNode(XML.EnvelopeBodyFaultXPath + "/faultcode");
			if (faultNode == null)
			{
				return "";
			}
			return faultNode.InnerText;
		}

		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		public string GetFaultActor(XmlDocument dom)
		{
			if (dom == null)
			{
				throw new ArgumentNullException("dom");
			}
			XmlNode faultNode = dom.SelectSingleNode(XML.EnvelopeBodyFaultXPath + "/faultactor");
			if (faultNode == null)
			{
				return "";
			}
			return faultNode.InnerText;
		}


		/// <summary>
		/// Overwrites or creates faultcode in the first Fault. XmlQualifiedName.ToString joins
		/// namespace and name with a colon when a namespace is set.
		/// </summary>
		internal static void SetFaultCode(XmlDocument faultDom, XmlQualifiedName faultCode)
		{
			XmlNode faultNode = faultDom.SelectSingleNode(XML.EnvelopeBodyFaultXPath);
			if (faultNode == null)
			{
				throw new ArgumentException("Must contain Fault tag.", "faultDom");
			}

			XmlNode faultCodeNode = XML.AppendNewElementIfNotExist(faultNode, "faultcode");
			faultCodeNode.InnerText = faultCode.ToString();
		}

		/// <summary>
		/// A missing or empty id attribute throws the attribute-missing server exception. Otherwise
		/// the value is passed to Utilities.IsIdValid with true as its second argument before being
		/// returned.
		/// </summary>
		internal string GetNotEmptyId(XmlElement item)
		{
			string result = item.GetAttribute("id");
			if (string.IsNullOrEmpty(result))
			{
				throw ServerExceptionFactory.Create(CCO.ErrorLookup, typeof(AttributeIdIsMissingException));
			}
			else
			{
				Utilities.IsIdValid(result, true);
				return result;
			}
		}


		//Used in validate user
		//Exeption generates, but it is wrapped in VU and does not get to client
		internal static string GetNotEmptyElementValue(XmlNode node, string elementName)
		{
			string result = XML.GetNodeElement(node, elementName);

			if (string.IsNullOrEmpty(result))
			{
				throw new MissingCriteriaException("Missed required property", new FailedItemDetails("", CriteriaType.Name, elementName));
			}
			return result;
		}


		/// <summary>
		/// Uses the non-strict search, so a document-wide //Item lookup is the last resort.
		/// </summary>
		internal XmlElement GetNotNullRequestItem(XmlDocument dom)
		{
			bool strict = false;
			strict = false;
			return GetNotNullRequestItem(dom, strict);
		}


		/// <summary>
		/// Gets Item node from request incoming dom.
		/// In case if item is not found in root XmlDocument.DocumentElement
		/// then search deeper in "SOAP:Envelope/SOAP:Body" path for tag Item.
		/// If still not found the search for //Item.
		/// </summary>
		/// <param name="dom">Incoming XmlDocument with requwst.</param>
		/// <param name="strictMode">Means that we always check SOAP Element (Envelope/Body/Item).
		/// There should always be such element. Maybe, there are no needs in run soft mode??</param>
		/// <returns></returns>
		internal XmlElement GetNotNullRequestItem(XmlDocument dom, bool strictMode)
		{
			//Get Item from incoming XML
			XmlElement item = dom.DocumentElement;

			if (item != null)
			{
				if (Aras.VisualBasic.CompilerServices.Operators.CompareString(item.Name, "Item", false) == 0)
				{
					return item;
				}
				else
				{
					item = null;
				}

				XmlNode bodyNode = dom.SelectSingleNode(XML.EnvelopeBodyXPath);
				if (bodyNode != null)
				{
					item = (XmlElement)bodyNode.SelectSingleNode("./*/Item");
					if (item == null)
					{
						item = (XmlElement)bodyNode.SelectSingleNode("./Item");
					}
				}

				if (item == null && !strictMode)
				{
					item = (XmlElement)dom.SelectSingleNode("//Item");
				}
			}

			if (item == null)
			{
				InnovatorServerException ex = ServerExceptionFactory.Create(CCO.ErrorLookup, typeof(TagItemIsNotFoundInRequestException));
				throw ex;
			}

			return item;
		}

		/// <summary>
		/// Search order: a root named Item, then Body/Result/Item, then the first Item anywhere.
		/// There is no strict mode here, and failure throws the response tag-not-found exception.
		/// </summary>
		internal XmlElement GetNotNullResponseItem(XmlDocument dom)
		{
			XmlElement item = dom.DocumentElement;

			if (item != null)
			{
				if (string.Equals(item.Name, "Item", StringComparison.Ordinal))
				{
					return item;
				}
				else
				{
					item = null;
				}

				XmlNode result = XML.GetResultNodeFromResponse(dom);

				if (result != null)
				{
					item = (XmlElement)result.SelectSingleNode("./Item");
				}

				if (item == null)
				{
					item = (XmlElement)dom.SelectSingleNode("//Item");
				}
			}

			if (item == null)
			{
				throw ServerExceptionFactory.Create(CCO.ErrorLookup, typeof(TagItemIsNotFoundInResponseException));
			}

			return item;
		}


		//Returns a Result node from teh response dom
		internal static XmlElement GetResultNodeFromResponse(XmlDocument xmlDocument)
		{
			if (xmlDocument == null)
				throw new ArgumentNullException("xmlDocument");
			return (XmlElement)xmlDocument.SelectSingleNode(XML.EnvelopeBodyResultXPath);
		}


		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		[SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "XML")]
		public string Escape4XML(string xmlString)
		{
			return xmlString.EscapeXml();
		}

		internal string EscapeXmlAttribute(string attrVal)
		{
			return Escape4XML(attrVal);
		}


		//this function return valid html with needed replace only for <>
		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		[Obsolete("Obsolete since 9.3 SP6. Do not use in core. Use static method HtmlEncode() of Utilities class instead.", false)]
		public string Escape4Html(string str)
		{
			return Utilities.HtmlEncode(str);
		}

		/// <summary>
		/// XPath 1.0 literals cannot escape quotes. A value with apostrophes is therefore split
		/// into a concat call, with each apostrophe supplied as a double-quoted literal: O'Neil
		/// becomes concat('O',"'",'Neil'). A value without apostrophes is simply wrapped in single
		/// quotes.
		/// </summary>
		internal static string EscapeXPathStringCriteria(string str)
		{
			//double \' to have it not in processor instruction
			string tmp = str.Replace("'", "',\"'\",'");
			if (Aras.VisualBasic.CompilerServices.Operators.CompareString(tmp, str, false) != 0)
			{
				return "concat('" + tmp + "')";
			}
			else
			{
				return "'" + str + "'";
			}
		}

		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		public string WrapInEnvelope(string xmlToWrap)
		{
			return XML.EnvelopeBodyStart + xmlToWrap + XML.EnvelopeBodyEnd;
		}

		/// <summary>
		/// Imports a deep copy of the cached template's root into outDom, replacing any existing
		/// root. Later substitution therefore edits the copy, never the shared cached document.
		/// </summary>
		public void LoadTemplate(XmlDocument outDom, string template)
		{
			if (outDom == null)
				throw new ArgumentNullException("outDom");

			XmlDocument src = GetTemplate(template);
			XmlNode newNode = outDom.ImportNode(src.DocumentElement, true);
			if (outDom.DocumentElement == null)
				outDom.AppendChild(newNode);
			else
				outDom.ReplaceChild(newNode, outDom.DocumentElement);
		}

		/// <summary>
		/// These overloads load the template and then replace every attribute value or leaf text
		/// that exactly equals a key with that key's value; partial matches stay as they are. With
		/// key "{name}" and value "Part", an attribute name="{name}" becomes name="Part".
		/// </summary>
		public void LoadTemplate(XmlDocument outDom, string template, string key, string value)
		{
			ListDictionary d = new();

			LoadTemplate(outDom, template);
			d.Add(key, value);
			Substitution(outDom, d);
		}

		public void LoadTemplate(XmlDocument outDom, string template, string key, string value, string secondKey, string secondValue)
		{
			ListDictionary d = new();

			LoadTemplate(outDom, template);
			d.Add(key, value);
			d.Add(secondKey, secondValue);
			Substitution(outDom, d);
		}

		public void LoadTemplate(XmlDocument outDom, string template, string key, string value, string secondKey, string secondValue, string thirdKey, string thirdValue)
		{
			ListDictionary d = new();

			LoadTemplate(outDom, template);
			d.Add(key, value);
			d.Add(secondKey, secondValue);
			d.Add(thirdKey, thirdValue);
			Substitution(outDom, d);
		}

		/// <summary>
		/// Maps the template path to a physical file and serves the parsed document from the web
		/// cache, keyed by that path. On a miss it returns null when the file does not exist.
		/// Otherwise it loads the file, caches it at high priority with a file dependency and no
		/// sliding expiration, and logs it. The returned document is the shared cached instance, so
		/// callers copy it rather than editing it, as LoadTemplate does.
		/// </summary>
		public XmlDocument GetTemplate(string template)
		{
			XmlDocument result;
			string mapPath;
			System.Web.Caching.Cache cache;

			mapPath = Utilities.ServerMapPath(template);

			cache = HttpRuntime.Cache;

			result = (XmlDocument)cache[mapPath];

			if (result != null)
			{
				return result;
			}
			else
			{
				result = XML.CreateNewXMLDocument();
			}

			if (!File.Exists(mapPath))
				return null;

			result.Load(mapPath);
			using (CacheDependency dependency = new(mapPath))
			{
				cache.Insert(mapPath, result, dependency, DateTime.Now.AddSeconds(86400000), TimeSpan.Zero,
							 CacheItemPriority.High, null);
				CCO.Logger.debuglog(mapPath, result);
			}
			return result;
		}

		private delegate string Substvaluefcn2(string key, object cB);

		/// <summary>
		/// Returns the mapped value as a string when the whole input is a key; otherwise it returns
		/// the input unchanged.
		/// </summary>
		private string substviadictionary(string key, object cB)
		{
			IDictionary d = (IDictionary)cB;

			if (d.Contains(key))
			{
				return Aras.VisualBasic.CompilerServices.Conversions.ToString(d[key]);
			}
			else
			{
				return key;
			}
		}

		private void Substitution(XmlDocument document, IEnumerable table)
		{
			XML.Substitution(document.DocumentElement, this.substviadictionary, table);
		}

		/// <summary>
		/// Walks the element tree depth first, and every attribute value passes through fcn. An
		/// element that has child nodes but no child elements has its whole text replaced by fcn's
		/// result. Elements with no children at all keep their content. In mixed content, only the
		/// child elements are processed.
		/// </summary>
		private static void Substitution(XmlElement node, Substvaluefcn2 fcn, object cb)
		{
			XmlAttributeCollection atts = null;
			int cl = 0;
			if (node.HasAttributes)
			{
				atts = node.Attributes;
				foreach (XmlAttribute att in atts)
				{
					att.Value = fcn(att.Value, cb);
				}
			}
			if (node.HasChildNodes)
			{
				cl = 0;
				foreach (XmlNode n in node.ChildNodes)
				{
					if (n is XmlElement child)
					{
						cl++;
						XML.Substitution(child, fcn, cb);
					}
				}
				if (cl == 0)
				{
					node.InnerText = fcn(node.InnerText, cb);
				}
			}
		}


		/// <summary>
		/// Defaults to true: no attributes or no doGetItem attribute means fetch. Any value other
		/// than exactly "0" also counts as true.
		/// </summary>
		internal static bool GetDoGetItemFlag(XmlNode node)
		{
			XmlAttributeCollection attributes = node.Attributes;

			if (attributes.Count == 0)
			{
				return true;
			}

			XmlAttribute doGetItemAttr = attributes["doGetItem"];
			if (doGetItemAttr == null)
			{
				return true;
			}

			return !string.Equals(doGetItemAttr.Value, "0", StringComparison.Ordinal);
		}

		/// <summary>
		/// A null item does nothing. An empty or missing doGetItem on the root becomes "1", and
		/// nested items are then flagged recursively.
		/// </summary>
		internal static void SetDoGetItemAttribute(Cache cache, XmlElement item)
		{
			if (item == null)
			{
				return;
			}

			string doGetItemValue = item.GetAttribute("doGetItem");
			if (string.IsNullOrEmpty(doGetItemValue))
			{
				item.SetAttribute("doGetItem", "1");
			}

			XML.SetDoGetItemAttributeToChildNodes(cache, item);
		}

		/// <summary>
		/// Visits each Item directly under a child element of item, such as Relationships/Item,
		/// that has no doGetItem value yet and passes the action filter. It sets doGetItem to 1
		/// when the item's type has any cached handler for the listed after-events, else 0, and
		/// then recurses into that Item. Items that already carry a value keep it, and their
		/// descendants are not visited.
		/// </summary>
		private static void SetDoGetItemAttributeToChildNodes(Cache cache, XmlNode item)
		{
			string[] abstractEvents = new string[] {
				"onAfterAdd",
				"onAfterUpdate",
				"onAfterMethod",
				"onAfterUnlock",
				"onAfterLock" };
			XmlNodeList changedItems = item.SelectNodes("*/Item[@action = 'add' or @action='create' or @action != 'merge' or @action='lock' or @action='unlock'][not(@doGetItem) or @doGetItem = '']");
			for (int i = 0; i <= changedItems.Count - 1; i++)
			{
				XmlElement changedItem = (XmlElement)changedItems[i];
				string value = "0";
				ItemTypeInfo itInfo = cache.GetItemTypeFromCache(changedItem);
				if (abstractEvents.Any(eventName => cache.GetEventFromCache(itInfo.Id, eventName).Count > 0))
				{
					value = "1";
				}
				changedItem.SetAttribute("doGetItem", value);
				XML.SetDoGetItemAttributeToChildNodes(cache, changedItem);
			}
		}

		/// <summary>
		/// Prefix and namespace used for fault detail elements and exception attributes.
		/// </summary>
		internal const string ArasFaultNamespace = "af";
		internal const string ArasFaultUri = "http://www.aras.com/InnovatorFault";

		internal const string SoapEnvUri = "http://schemas.xmlsoap.org/soap/envelope/";
		internal const string SoapNamespace = "SOAP-ENV";
		/// <summary>
		/// Literal text form used by WrapInEnvelope; it declares the SOAP-ENV prefix on Envelope.
		/// </summary>
		internal const string EnvelopeBodyStart = "<SOAP-ENV:Envelope xmlns:SOAP-ENV=\"" + XML.SoapEnvUri + "\"><SOAP-ENV:Body>";
		internal const string EnvelopeBodyEnd = "</" + XML.SoapNamespace + ":Body></" + XML.SoapNamespace + ":Envelope>";
		/// <summary>
		/// Accepts both the SOAP envelope namespace and no namespace, so unqualified Envelope, Body
		/// and Fault elements also match.
		/// </summary>
		private const string SoapNamespaceCheck = "namespace-uri()='" + XML.SoapEnvUri + "' or namespace-uri()=''";

		/// <summary>
		/// Envelope is matched only as the document root; Body and Fault are relative steps joined
		/// beneath it in the combined paths.
		/// </summary>
		internal const string EnvelopeXPath = "/*[local-name()='Envelope' and (" + XML.SoapNamespaceCheck + ")]";
		internal const string BodyXPath = "*[local-name()='Body' and (" + XML.SoapNamespaceCheck + ")]";
		internal const string FaultXPath = "*[local-name()='Fault' and (" + XML.SoapNamespaceCheck + ")]";

		internal const string EnvelopeBodyXPath = XML.EnvelopeXPath + "/" + XML.BodyXPath;
		internal const string EnvelopeBodyResultXPath = XML.EnvelopeBodyXPath + "/Result";
		internal const string EnvelopeBodyFaultXPath = XML.EnvelopeBodyXPath + "/" + XML.FaultXPath;
		internal const string EnvelopeBodyFaultDetailXPath = XML.EnvelopeBodyFaultXPath + "/detail";
	}
}
