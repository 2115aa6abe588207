/*
 * Builds a tree of classification nodes from class_structure XML and renders it back as XML
 * annotated for an item type. The constructor loads the XML, or a lone root class whose id is the
 * item type id, and fills in missing ids through ConvertForCompatibility. AppendClassStructureItem
 * then walks the elements depth-first and adds one ClassStructureItem per element to a set. Each
 * item holds its parent and a slash-separated full name, which Item, LtOrEq and ToXml use to find
 * classes, test ancestry and annotate nodes. The static helpers rewrite class paths and null out
 * properties that do not fit an item's classification.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;

namespace Aras.Server.Core
{
    /// <summary>
    /// One node of the classification tree; all of its fields are set once in the constructor.
    /// </summary>
    internal class ClassStructureItem
    {
        private bool _isLeaf;
        private string _className;
        private string _classId;
        private string _classFullName;
        private ClassStructureItem _parentStructureItem;

        internal bool IsLeaf
        {
            get
            {
                return _isLeaf;
            }
        }
        internal string ClassName
        {
            get
            {
                return _className;
            }
        }
        internal string ClassId
        {
            get
            {
                return _classId;
            }
        }
        internal string ClassFullName
        {
            get
            {
                return _classFullName;
            }
        }
        internal ClassStructureItem ParentStructureItem
        {
            get
            {
                return _parentStructureItem;
            }
        }

        internal ClassStructureItem(string className, string classId, bool isLeaf, ClassStructureItem parentStructureItem)
        {

            _isLeaf = isLeaf;
            _classId = classId;
            _className = className;
            _parentStructureItem = parentStructureItem;

            // The root has no full name and its children use their own name; deeper nodes join the
            // parent's full name with a slash, so under the root, class A is "A" and its child B
            // is "A/B".
            if (_parentStructureItem == null)
            {
                _classFullName = null;
                return;
            }

            if (string.IsNullOrEmpty(ParentStructureItem.ClassFullName))
            {
                _classFullName = _className;
                return;
            }

            _classFullName = String.Format(CultureInfo.InvariantCulture, "{0}/{1}", parentStructureItem.ClassFullName, _className);
        }
    }


    [Serializable]
    internal class ClassStructure
    {
        [NonSerialized]
        private XmlDocument _classStructure = XML.CreateNewXMLDocument();
        [NonSerialized]
        private HashSet<ClassStructureItem> _csItms = new HashSet<ClassStructureItem>() ;

        internal ClassStructure(string classStructure, string itemTypeId)
        {
            string csXml = classStructure;
            // With no stored structure the tree is only a root class whose id is the item type id,
            // so IsEmpty is true.
            if (string.IsNullOrEmpty(csXml))
            {
                csXml = string.Format(CultureInfo.InvariantCulture, "<class id='{0}'/>", itemTypeId);
                _classStructure.LoadXml(csXml);
            }
            else
            {
                _classStructure.LoadXml(csXml);
                // Stored XML may lack ids, and these are generated first because
                // AppendClassStructureItem rejects a node without an id.
                ConvertForCompatibility(_classStructure.DocumentElement, itemTypeId);
            }

            AppendClassStructureItem(_classStructure.DocumentElement, null);
        }

        private static void ConvertForCompatibility(XmlElement node, string parentXpath)
        {
            var xpath = new StringBuilder(parentXpath);

            string id = string.Empty;

            // The root's parent is the document itself; its name is removed and its id defaults to
            // the incoming path, which is the item type id.
            bool isRootNode = node.OwnerDocument == node.ParentNode;
            if (isRootNode)
            {
                node.RemoveAttribute("name");
                id = xpath.ToString();
            }
            else
            {
                // A non-root id is the MD5 hex of the accumulated path; with item type id T, child
                // A is hashed from "TA" and its child B from "TA/B", since no slash follows the
                // root's part.
                xpath.Append(node.GetAttribute("name"));
                id = GetMd5Hash(xpath.ToString());
                xpath.Append("/");
            }


            // Existing ids are kept; only missing or empty ones are filled.
            if (string.IsNullOrEmpty(node.GetAttribute("id")))
            {
                node.SetAttribute("id", id);
            }

            foreach (XmlElement childNode in node.ChildNodes)
            {
                ConvertForCompatibility(childNode, xpath.ToString());
            }
        }

        /// <summary>
        /// Get MD5 hash of specified string
        /// </summary>
        /// <param name="input"></param>
        /// <returns></returns>
        private static string GetMd5Hash(string input)
        {
            // Yields 32 uppercase hex characters from the UTF-8 bytes of the input, so the same
            // path always gives the same id.
            using (MD5CryptoServiceProvider md5Hasher = new MD5CryptoServiceProvider())
            {
                // Convert the input string to a byte array and compute the hash.
                byte[] data = md5Hasher.ComputeHash(Encoding.UTF8.GetBytes(input));

                // Create a new Stringbuilder to collect the bytes
                // and create a string.
                StringBuilder sBuilder = new StringBuilder();

                // Loop through each byte of the hashed data 
                // and format each one as a hexadecimal string.
                foreach (byte b in data)
                {
                    sBuilder.Append(b.ToString("x2", CultureInfo.InvariantCulture).ToUpperInvariant());
                }
                // Return the hexadecimal string.
                return sBuilder.ToString();
            }
        }

        internal static void ConvertProperty_ItemType_class_structure_ForCompatibility(XmlElement item)
        {
            string attrType = item.GetAttribute("type");

            // Only ItemType items with a non-empty class_structure are rewritten; anything else
            // returns untouched.
            if (string.Compare(attrType, "ItemType", StringComparison.Ordinal) != 0)
                return;

            string class_strctEl = XML.GetNodeElement(item, "class_structure");

            if (string.IsNullOrEmpty(class_strctEl))
                return;

            string attrItemId = item.GetAttribute("id");
            var doc = XML.CreateNewXMLDocument();
            // Whitespace between elements is not loaded as child nodes before the recursive pass
            // walks them.
            doc.PreserveWhitespace = false;

            doc.LoadXml(class_strctEl);

            ClassStructure.ConvertForCompatibility(doc.DocumentElement, attrItemId);

            // The structure, now carrying an id on every class node, replaces the property value.
            XML.SetItemProperty(item, "class_structure", doc.InnerXml);
        }

        internal static string ConvertClassSpecificProperty(XmlElement item, string propName)
        {
            string classPath = XML.GetNodeElement(item, propName);
            if (!string.IsNullOrEmpty(classPath))
            {
                // Strips the leading root segment and one following slash: "/Root/A/B" becomes
                // "A/B", and "/Root" becomes empty, in which case the property is set to null
                // instead; a value without a leading slash passes through unchanged.
                classPath = Regex.Replace(classPath, "^/[^/]+[/]?", string.Empty);
                if (string.IsNullOrEmpty(classPath))
                {
                    XML.SetItemPropertyNullInternal(item, propName, true);
                }
                else
                {
                    XML.SetItemProperty(item, propName, classPath);
                }
            }
            // Returns the stripped path, or the value as read when it was null or empty.
            return classPath;
        }

        /// <summary>
        /// Sets to null the properties of the item whose class path does not fit
        /// the item's classification.
        /// </summary>
        /// <param name="item">Item node.</param>
        /// <param name="itProps">List of specified properties belong to ItemType object.</param>
        /// <param name="clasStructure">Class structure of ItemType object</param>
        internal static void ClearPropsWithWrongClassPath(XmlElement item, PropertiesList itProps, ClassStructure clasStructure)
        {
            // Nothing is cleared unless the item carries a classification and the structure has
            // classes below the root.
            if (XML.ItemPropertyExists(item, "classification") && !clasStructure.IsEmpty)
            {
                string classification = XML.GetNodeElement(item, "classification");

                string propClassPath;
                PropertyInfo iprop;

                for (int j = 0; j <= itProps.Count - 1; ++j)
                {
                    iprop = itProps[j];
                    propClassPath = iprop.Class_path;

                    // A slash is appended to the classification so whole segments are matched: for
                    // classification "A/B", class paths "A" and "A/B" are kept, while "A/C" and
                    // "AB" are nulled; properties without a class path are always kept.
                    if (!string.IsNullOrEmpty(propClassPath) && !StartsWith(classification + "/", propClassPath))
                    {
                        iprop.SetNullValue(item);
                    }
                }
            }
        }

        /// <summary>
        /// Checks whether the first parameter starts with 
        /// the second parameter, where both parameters are xpaths 
        /// (i.e. the second string separated with '/').
        /// </summary>
        /// <param name="path"></param>
        /// <param name="prefix"></param>
        /// <returns></returns>
        private static bool StartsWith(string path, string prefix)
        {
            // True only when path begins with prefix followed by '/'. The length check skips
            // building the regex when a match is impossible.
            if (prefix.Length > path.Length)
                return false;

            // Escaping makes dots, brackets and similar characters in class names match literally.
            Regex exp = new Regex("^" + Regex.Escape(prefix) + "/", RegexOptions.CultureInvariant);

            return exp.IsMatch(path);
        }

        internal ClassStructureItem Item(string classification)
        {
            string classif = classification;
            foreach (var item in _csItms)
            {
                // Null and empty compare equal here, so a null or empty classification returns the
                // root, whose full name is null; with duplicate full names the first one
                // enumerated wins.
                if (string.Compare(classif ?? string.Empty, item.ClassFullName ?? string.Empty, StringComparison.Ordinal) == 0)
                    return item;
            }
            return null;
        }

        internal HashSet<ClassStructureItem> Items
        {
            get
            {
                return _csItms;
            }
        }
        internal bool IsEmpty
        {
            get
            {
                // The constructor always adds the root, so a count of one means no classes were
                // defined below it.
                return _csItms.Count <= 1;
            }
        }

        internal bool LtOrEq(ClassStructureItem a, ClassStructureItem b)
        {
            // Throws only when neither argument is in this structure; if just one of them is, the
            // walk below still runs.
            if (!_csItms.Contains(a) && !_csItms.Contains(b))
                throw new ArgumentException("Compared objects must belong to the current ClassStructure.");

            bool retVal = false;
            // Walks from b up through its parents, so the result is true when a is b or one of its
            // ancestors: the root and A each compare less than or equal to A/B, but A/B does not
            // to A.
            for (ClassStructureItem classStructureItem = b; !retVal && classStructureItem != null; classStructureItem = classStructureItem.ParentStructureItem)
            {
                retVal = object.ReferenceEquals(a, classStructureItem);
            }
            return retVal;
        }

        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2201:DoNotRaiseReservedExceptionTypes")]
        internal XmlElement ToXml(XmlDocument dom, ItemTypeInfo itemType, string rootClassLabel, ICache cache, IGetItemProxy getItem, IErrorLookup errorLookup)
        {
            XmlElement classStNd = (XmlElement)dom.ImportNode(_classStructure.DocumentElement, true);

            if (string.IsNullOrEmpty(rootClassLabel))
            {
                classStNd.SetAttribute("label", itemType.Name);
            }
            else
            {
                classStNd.SetAttribute("label", rootClassLabel);
            }

            int nodeCount = 0;
            var nodesWithChildren = classStNd.SelectNodes("descendant-or-self::*");

            // Elements are paired with items by position, so the copied nodes and the set must
            // agree in count.
            if (nodesWithChildren.Count != _csItms.Count)
                throw new Exception("Classification: nodes count does not match with structure items count");

            ClassStructureItem classStructureItem = null;
            bool disableNode = false;

            for (nodeCount = 0; nodeCount <= nodesWithChildren.Count - 1; ++nodeCount)
            {
                // The nth element in document order takes its full name and checks from the nth
                // item of the set; the items were added in that same depth-first order.
                classStructureItem = _csItms.ElementAt(nodeCount);
                ((XmlElement)nodesWithChildren.Item(nodeCount)).SetAttribute("full_name", classStructureItem.ClassFullName);

                //Disable non-leaf classifications
                disableNode = !classStructureItem.IsLeaf || (classStructureItem.ParentStructureItem == null);

                //Disable not-authorized classifications.
                if (!disableNode)
                {
                    // A leaf stays enabled only if the item type allows adding items of that
                    // class, unless the type is a relationship using source access, which keeps
                    // every leaf enabled.
                    disableNode = !itemType.HasCanAdd(errorLookup, getItem, null, classStructureItem.ClassFullName, false);
                    if (itemType.IsRelationshipAndUseSrcAccess) disableNode = false;
                }

                if (disableNode)
                {
                    ((XmlElement)nodesWithChildren.Item(nodeCount)).SetAttribute("enabled", "0");
                }
                ((XmlElement)nodesWithChildren.Item(nodeCount)).SetAttribute("permission_id", itemType.Default_permission_id);

                // Lifecycle map
                string[] lifeCycleMaps = itemType.LCMapIDs.Items(classStructureItem.ClassFullName);
                // Only the first lifecycle map listed for the class is used; it sets lcmap_id, and
                // a non-empty permission on its start state replaces the default permission_id set
                // above.
                if (lifeCycleMaps.Length > 0)
                {
                    Aras.Server.Core.LCMapInfo lcm = cache.GetLcMapFromCache(lifeCycleMaps[0]);
                    ((XmlElement)nodesWithChildren.Item(nodeCount)).SetAttribute("lcmap_id", lcm.Id);

                    Aras.Server.Core.LCSInfo lcsState = cache.GetLCSFromCache(lcm.StartStateID);
                    if (!string.IsNullOrEmpty(lcsState.State_permission_id))
                    {
                        ((XmlElement)nodesWithChildren.Item(nodeCount)).SetAttribute("permission_id", lcsState.State_permission_id);
                    }
                }
            }

            return classStNd;
        }

        /// <summary>
        /// Adds ClassStructureItem object corresponded to input classNd xmlElement to _csItms. 
        /// If the nd got children nodes all its children should be added to _csItms too.
        /// </summary>
        /// <param name="classNd"></param>
        private void AppendClassStructureItem(XmlElement classNd, ClassStructureItem parentItm)
        {
            if (classNd == null)
            {
                throw new ArgumentNullException("classNd");
            }

            // Only element children count, so a class with text but no child elements is a leaf.
            var itsChildren = classNd.SelectNodes("*");

            string id = classNd.GetAttribute("id");
            if ("class" != classNd.LocalName || string.IsNullOrEmpty(id))
            {
                throw new ArgumentException("Input class node has localName<>'class' or its id attribute is empty. Class node xml is " + classNd.OuterXml + " Full xml is " + classNd.OwnerDocument.OuterXml);
            }

            bool isLeaf = 0 == itsChildren.Count;

            string name = classNd.GetAttribute("name");

            // Every non-root class needs a name because its full name is built from it; a missing
            // attribute reads as empty and is rejected too, while the root may have none.
            if (parentItm != null && string.Empty == name)
            {
                throw new ArgumentException("Input class node name attribute is empty. Class node xml is " + classNd.OuterXml + " Full xml is " + classNd.OwnerDocument.OuterXml);
            }

            ClassStructureItem nd = new ClassStructureItem(name, id, isLeaf, parentItm);
            // A parent is added before its children, giving the depth-first order that ToXml pairs
            // with document order.
            _csItms.Add(nd);

            foreach (XmlElement child in itsChildren)
            {
                AppendClassStructureItem(child, nd);
            }
        }
    }
}
