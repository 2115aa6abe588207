using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Xml;
using System.Web.UI;

using Aras.IOM;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.Serialization;
using System.Web.Script.Serialization;
using System.Xml.XPath;

namespace Aras.Server.SSVC
{
    /// <summary>
    /// This class stores feedids and feedtypes i.e. html pages, Workflow, Notification and Discussion plus fileselector Ids
    /// for aggregation by the Aggregation engine, The structure of the classes based on the Json format chosen for aggregation delivery (Static, Dynamic).
    /// </summary>
    /// <remarks>
    /// Added to achieve better serialization of the .net objects.
    /// </remarks>
    [DataContract]
    public class AggregationData
    {
        /// <summary>
        /// Collections start empty, so serialization writes [] instead of null.
        /// </summary>
        public AggregationData()
        {
            FeedList = new Collection<FeedListItem>();
            InitialItemIds = new Collection<string>();
            FileSelectors = new Collection<FileselectorItem>();
        }
        
        [SuppressMessage("Microsoft.Usage", "CA2227:CollectionPropertiesShouldBeReadOnly")]
        [DataMember(Name = "feedlist")]
        public Collection<FeedListItem> FeedList { 
            get;
            set; 
        }
        
        /// <summary>
        /// ItemNode and InitialItemIds are left out of both DataContract and JavaScript
        /// serialization, so they exist only on the server.
        /// </summary>
        [ScriptIgnore]
        [IgnoreDataMember]
        public XmlNode ItemNode;

		[DataMember( Name = "fileselectors" )]
        [SuppressMessage("Microsoft.Usage", "CA2227:CollectionPropertiesShouldBeReadOnly")]
		public Collection<FileselectorItem> FileSelectors { 
			get; 
			set;
		}

        [ScriptIgnore]
        [IgnoreDataMember]
        [SuppressMessage("Microsoft.Design", "CA1051:DoNotDeclareVisibleInstanceFields")]
        public Collection<string> InitialItemIds;
    }

    [DataContract]
    public class FeedListItem
    {
        [DataMember(Name = "type")]
        public string FeedType { get; set; }
        [DataMember(Name = "id")]
        public string FeedId { get; set; }
    }

    [DataContract]
    public class FileselectorItem
    {
        [DataMember(Name = "file_selector_id")] public string FileSelectorId { get; set; }
        [DataMember(Name = "file_selector_type")] public string FileSelectorType { get; set; }
    }

	/// <summary>
	/// This class stores item id`s along with their item-classification to enable individual item processing
	/// based on their itemtypes and a relative keyword
	/// </summary>
	internal class AggregationItemsGroup
	{
		/// <summary>
		/// The key is the item id and the value is its node; the dictionary is created in the
		/// constructor and exposed without a copy.
		/// </summary>
		private Dictionary<string, XmlNode> ItemsList;
		private XmlNodeList GroupFeeds;

		internal AggregationItemsGroup()
		{
			ItemsList = new Dictionary<string, XmlNode>();
		}

		internal string ItemTypeId { set; get; }
		internal string Classification { set; get; }
		internal bool IsIndividual { set; get; }
		internal Dictionary<string, XmlNode> itemsList { get { return ItemsList; } }
		internal XmlNodeList groupFeeds { get { return GroupFeeds; } set { GroupFeeds = value; } }

	}
}
