/*
 * Value type that pairs a grid XML node with a block of body HTML, returned by the image viewer
 * web method. Equality compares the stored navigable with its own Equals and the HTML by string
 * value.
 */
using System.Diagnostics.CodeAnalysis;
using System.Xml;
using System.Xml.XPath;

namespace Aras.Client.Core.ImageBrowser
{
    public struct ImageBrowserViewData
    {
        /// <summary>
        /// The this() call zero-initializes every field before the two assignments.
        /// </summary>
        public ImageBrowserViewData(IXPathNavigable gridXml, string bodyHtml)
            : this()
        {
            this.pGridXml = gridXml;
            this.pBodyHtml = bodyHtml;
        }

        private IXPathNavigable pGridXml;
        [SuppressMessage("Microsoft.Design", "CA1059:MembersShouldNotExposeCertainConcreteTypes")]
        public XmlNode GridXml
        {
            // The stored value is typed IXPathNavigable, so this cast throws InvalidCastException
            // if the constructor was given a navigable that is not an XmlNode.
            get { return (XmlNode)this.pGridXml; }
            set { this.pGridXml = value; }
        }

        private string pBodyHtml;
        public string BodyHtml
        {
            get { return this.pBodyHtml; }
            set { this.pBodyHtml = value; }
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }
            if (obj.GetType() != typeof(ImageBrowserViewData))
            {
                return false;
            }

            ImageBrowserViewData right = (ImageBrowserViewData)obj;

            // XmlNode does not override Equals, so the grids compare by reference: two values are
            // equal only when they hold the same node instance and identical HTML text.
            return pGridXml.Equals(right.pGridXml) && pBodyHtml == right.pBodyHtml;
        }

        public override int GetHashCode()
        {
            return this.pGridXml.GetHashCode() ^ this.pBodyHtml.GetHashCode();
        }

        /// <summary>
        /// Both operators delegate to Equals, so they share its rules.
        /// </summary>
        public static bool operator ==(ImageBrowserViewData left, ImageBrowserViewData right)
        {
            return left.Equals(right);
        }

        public static bool operator !=(ImageBrowserViewData left, ImageBrowserViewData right)
        {
            return !left.Equals(right);
        }
    }
}
