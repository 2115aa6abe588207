/*
 * Gives method code access to one CallContext. It forwards item operations to that context's
 * ApplyItem, AddItem, GetItem, LifeCycle, XML, Variables and Utilities members, and to the static
 * XML helpers. The public methods with ref parameters pass their values to internal counterparts
 * that take plain parameters, so only mustBeCalled in ExecuteMethodByName can change the caller's
 * variables. The void methods can therefore return results only by changing the XmlDocument
 * objects passed in. An instance made with the parameterless constructor has no context, so each
 * member that reads CallContext throws NullReferenceException.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    public class CCProxy
    {
        /// <summary>
        /// Protected so that derived classes can reach the context directly; it is null when the
        /// parameterless constructor is used.
        /// </summary>
        protected CallContext CallContext;

        internal CCProxy(CallContext newCallContext)
        {
            CallContext = newCallContext;
        }
        internal CCProxy() { }

        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "CCO")]
        public CallContext CCO
        {
            get { return CallContext; }
        }

		internal void ApplyItemInternal(System.Xml.XmlDocument itemDom, System.Xml.XmlDocument responseDom)
        {
			// itemDom and responseDom are this method's own parameters, so if ApplyItem replaces
			// either through ref, the new document stays here and never reaches the caller.
			CallContext.ApplyItem.ApplyItem(ref itemDom, null, ref responseDom);
        }

        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#"), 
        SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#"),
        Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
        public void ApplyItem(ref System.Xml.XmlDocument itemDom, ref System.Xml.XmlDocument responseDom)
        {
            ApplyItemInternal(itemDom, responseDom);
        }

        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#"), 
        SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#"), 
        SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "2#"), 
        Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false),
        SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "3#")]
        public bool ExecuteMethodByName(ref System.Xml.XmlDocument inDom, ref System.Xml.XmlDocument outDom, ref string methodName, ref bool mustBeCalled)
        {
            // Only mustBeCalled is forwarded by ref, so it is the one argument whose change
            // reaches the caller; the bool comes straight from ExecuteMethodByNameInternal.
            return CallContext.ApplyItem.ExecuteMethodByNameInternal(inDom, outDom, methodName, ref mustBeCalled);
        }

        [Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
        public void AddItem(ref System.Xml.XmlDocument itemDom, ref System.Xml.XmlDocument responseDom)
        {
            AddItemInternal(itemDom, responseDom);
        }

        internal void AddItemInternal(System.Xml.XmlDocument itemDom, System.Xml.XmlDocument responseDom)
        {
            CallContext.AddItem.AddItemImpl(itemDom, responseDom);
        }

        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#"), 
        SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#"),
        Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
        public void GetItem(ref System.Xml.XmlDocument itemDom, ref System.Xml.XmlDocument responseDom)
        {
            GetItemInternal(itemDom, responseDom);
        }

        internal void GetItemInternal(System.Xml.XmlDocument itemDom, System.Xml.XmlDocument responseDom)
        {
            CallContext.GetItem.GetItemInternal(itemDom, responseDom);
        }

        internal void GetSingleItemInternal(string itemTypeName, string itemId, System.Xml.XmlDocument outDom)
        {
            CallContext.GetItem.GetSingleItem(itemTypeName, itemId, null, outDom);
        }

        public InnovatorDatabase InnDatabase
        {
            // This is read through CallContext.DB on each access, so it gives whatever that
            // context holds at the time of the call.
            get { return CallContext.DB.InnDatabase; }
        }

        internal void PromoteItemInternal(System.Xml.XmlDocument inDom,
            System.Xml.XmlDocument outDom)
        {
            CallContext.LifeCycle.PromoteItem(inDom, outDom);
        }


        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "XML"),
        SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        public System.Xml.XmlDocument CreateXMLDocument()
        {
            // This uses only the static XML type, so it works even without a CallContext.
            return XML.CreateNewXMLDocument();
        }


        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "2#"), 
        SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "3#"), 
        Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false), 
        SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#"),
        SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        public void CreateNewRelationship(ref string itemTypeName, ref System.Xml.XmlElement sourceItem,
            ref string relatedItemId, ref System.Xml.XmlDocument responseDom)
        {
            CreateNewRelationshipInternal(itemTypeName, sourceItem, relatedItemId, responseDom);
        }

        internal void CreateNewRelationshipInternal(string itemTypeName, System.Xml.XmlElement sourceItem,
            string relatedItemId, System.Xml.XmlDocument responseDom)
        {
            CallContext.XML.CreateNewRelationship(itemTypeName, sourceItem, relatedItemId, responseDom);
        }


        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        public string GetItemProperty(System.Xml.XmlNode node, string elementXPath)
        {
            // This helper and the property helpers below call static XML methods and never touch
            // CallContext.
            return XML.GetNodeElement(node, elementXPath);
        }

        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic"), Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
        public void SetItemProperty(ref System.Xml.XmlElement node, ref string element, ref string value)
        {
            // node, element and value go to XML.SetItemProperty by value, so declaring them ref
            // has no effect on the caller's variables.
            XML.SetItemProperty(node, element, value);
        }

        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic"), Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
        public static bool RemoveItemProperty(ref System.Xml.XmlElement node, ref string element)
        {
            // Unlike the methods around it, this one is static and is called on the type; its bool
            // comes straight from XML.RemoveItemProperty.
            return XML.RemoveItemProperty(node, element);
        }

        internal static System.Xml.XmlElement MakeBordersInternal(
            System.Xml.XmlDocument xmlDom)
        {
            return XML.MakeBordersImplementation(xmlDom);
        }

        public void MakeResponseMessage(System.Xml.XmlDocument xmlDom, string msg)
        {
            // This goes through CallContext.XML rather than the static XML type, so unlike the
            // property helpers it needs a context.
            CallContext.XML.MakeResponseMessage(xmlDom, msg);
        }

        [SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#"), 
        SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#"), 
        Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false), 
        SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "useGeneralMethod"),
        SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "2#")]
        public string GetKeyedName(ref string itemTypeName, ref string id, 
            ref bool useGeneralMethod)
        {

            // The item type is taken from the context cache by name. The given id is then queried
            // with a permissions check, asking only for the keyed_name column.
            var itemTypeInfo = CallContext.Cache.GetItemTypeFromCache(CriteriaType.ItemType, itemTypeName);
            IInnovatorDataSet itemDataSet = DB.GetItemInfoFromDatabaseWithPermissionsCheck(InnDatabase,
CallContext.Cache, CallContext.Variables, CallContext.ErrorLookup, itemTypeInfo,
new string[] { "keyed_name" },
new ItemCriteria(CallContext.ErrorLookup, "id", new[] { id }));
            return Conversions.ToString(itemDataSet["keyed_name"]);
        }

        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "ID")]
        public string GetUserID()
        {
            return CallContext.Variables.GetUserID();
        }

        public string GetLogsFolderPath()
        {
            return CallContext.Utilities.GetLogsFolderPath();
        }

        public void SaveTextData(string fileName, string text2Save,
            bool append2File)
        {
            // Like GetUserID and GetLogsFolderPath, this forwards to a member of the context, so
            // it needs an instance built with a CallContext.
            CallContext.Utilities.SaveTextData(fileName, text2Save,
                append2File);
        }
    }
}
