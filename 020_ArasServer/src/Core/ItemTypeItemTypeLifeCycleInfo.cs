/*
 * Handles the add and update of item type life cycle records. On add, the base checks run first
 * and then a shared utility prepares the item before it is saved. On update, after the base
 * checks, a class_path that is empty, or whose last slash is its first character, is stored as
 * null.
 */
#region Using directives

using System;
using System.Xml;

#endregion Using directives

namespace Aras.Server.Core
{
    [Serializable]
    [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1702:CompoundWordsShouldBeCasedCorrectly", MessageId = "LifeCycle")]
    public class ItemTypeItemTypeLifeCycleInfo : ItemTypeInfo
    {
		internal ItemTypeItemTypeLifeCycleInfo(
            IInnovatorDataSet itemTypeDS,
            IInnovatorDataSet lifecycleAndCanAddDS,
            IInnovatorDataSet morphaeDS)
			: base(itemTypeDS, lifecycleAndCanAddDS, morphaeDS)
		{
        }

        internal override void BeforeAdd(XmlElement item, XmlDocument errorDom, CallContext CCO)
        {
            base.BeforeAdd(item, errorDom, CCO);

            Utilities.BeforeItemTypeLifeCycleSave(item);
        }

        internal override void BeforeUpdate(UpdateItemInstructions instructions, XmlElement item, UpdatedItemInfoFromDb itemInfoFromDb, CallContext cco)
        {
            base.BeforeUpdate(instructions, item, itemInfoFromDb, cco);

            var classPathNode = item.SelectSingleNode("class_path");
            if (classPathNode == null)
            {
                return;
            }

            // A path such as "/" or "/Root" has its last slash at index 0, so it is cleared just
            // like an empty one. "/Root/Sub" has its last slash at index 5 and is kept. A missing
            // class_path element was already skipped by the early return above.
            if (string.IsNullOrEmpty(classPathNode.InnerText) || classPathNode.InnerText.LastIndexOf("/", StringComparison.OrdinalIgnoreCase) == 0)
            {
                XML.SetItemPropertyNullInternal(item, "class_path", true);
            }
        }
    }
}	// namespace
