namespace Aras.ConversionFramework.Models
{
    using Aras.ConversionFramework.Models.DAL;

    /// <summary>
    /// Class represents a server method item.
    /// </summary>
    internal class Method : ItemContext
    {
        /// <summary>
        /// A property that returns method name
        /// </summary>
        internal string Name
        {
            // The method name is used as the AML action, so it must match a server method name.
            get { return this.Item.getProperty("name", ""); }
        }

        /// <summary>
        /// The method invokes the given item (transforms the given item into AML and apply updates)
        /// </summary>
        /// <param name="item">The item to invoke</param>
        internal IOM.Item InvokeMethod(IOM.Item item)
        {
            // Builds a fresh AML document that holds a deep copy of the given item; the caller's
            // item is left untouched.
            var method = this.Innovator.newItem();
            var amlElement = method.dom.CreateElement("AML");
            var itemNode = (System.Xml.XmlElement)method.dom.ImportNode(item.node, true);
            amlElement.AppendChild(itemNode);
            // Clears the new item's document before adding the AML root, so the item node is the
            // only content.
            method.dom.RemoveAll();
            method.dom.AppendChild(amlElement);
            // Point the item at the imported node so that setAction changes the element that is
            // sent.
            method.node = itemNode;
            method.setAction(this.Name);
            // Runs the server method as the action on the item and returns the server's result.
            return this.Innovator.applyAML(method.dom.OuterXml);
        }

    }
}
