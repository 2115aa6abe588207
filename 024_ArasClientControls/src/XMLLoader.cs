/*
 * Fills a structure control from XML that is either passed inline or fetched from an address
 * relative to the control's base URI. Load(string) routes inline text, or the fetched response,
 * into Load(TextReader), which parses it and hands the root element to Build. Build creates the
 * top-level nodes as a root followed by next siblings, and AddItem adds nested item elements
 * depth-first. The structure is then flagged for size recalculation and redrawn.
 */
using System;
using System.IO;
using System.Net;
using Aras.Net;
using System.Xml;

namespace Aras.Client.Controls
{
    /// <summary>
    /// Builds a structure from the XML that Structure.GetStructure writes:
    /// &lt;structure&gt;&lt;item label="…" enabled="1|0" id="…"&gt;child items&lt;/item&gt;&lt;/structure&gt;.
    /// </summary>
    internal class XMLLoader
    {
        private readonly Structure structure;

        internal XMLLoader(Structure structure)
        {
            this.structure = structure;
        }

        internal void Load(TextReader reader)
        {
            XmlDocument doc = Aras.Net.WindowsAuthenticationHelper.CreateXmlDocument();
            doc.Load(reader);
            Build(doc.DocumentElement);
        }

        /// <summary>
        /// Takes the XML itself, or its address relative to the control's base address, fetched
        /// with the session's cookies of that server.
        /// </summary>
        internal void Load(string source)
        {
            // Leading whitespace is skipped, so any text whose first non-blank character is '<'
            // counts as XML and anything else as an address.
            if (source.TrimStart().StartsWith("<", StringComparison.Ordinal))
            {
                using (StringReader reader = new StringReader(source))
                    Load(reader);
                return;
            }
            Uri uri = new Uri(structure.container.BaseUri, source);
            WebRequest request = ApplicationRequestProvider.Instance.GetWebRequest(uri, CookieContainerProviderFactory.GetContextBasedCookieContainerProvider(uri));
            using (WebResponse response = request.GetResponse())
            using (StreamReader reader = new StreamReader(response.GetResponseStream()))
                Load(reader);
        }

        private void Build(XmlElement structureElement)
        {
            StructureItem previous = null;
            foreach (XmlElement itemElement in structureElement.SelectNodes("item"))
            {
                // The first item element becomes the root, and each later one is added as the next
                // sibling of the one before, which keeps document order.
                StructureItem item = (previous == null) ? structure.SetRootItem(itemElement.GetAttribute("label"))
                    : previous.AddNextItem(itemElement.GetAttribute("label"));
                AddItem(item, itemElement);
                previous = item;
            }
            // The flag is set before Refresh because the new nodes change the diagram's size.
            structure.recalculateSize = true;
            structure.Refresh();
        }

        private static void AddItem(StructureItem item, XmlElement itemElement)
        {
            // Without an id attribute the node keeps the id it was created with.
            if (itemElement.HasAttribute("id")) item.SetId(itemElement.GetAttribute("id"));
            // Only the exact value "0" disables a node; a missing attribute reads as an empty
            // string and leaves the node enabled.
            if (itemElement.GetAttribute("enabled") == "0") item.SetEnabled(false);
            // SelectNodes("item") returns direct child items only, so deeper levels are reached
            // through this recursion.
            foreach (XmlElement child in itemElement.SelectNodes("item"))
            {
                AddItem(item.AddChildItem(child.GetAttribute("label")), child);
            }
        }
    }
}
