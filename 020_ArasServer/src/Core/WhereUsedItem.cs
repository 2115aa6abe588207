using System;
using System.Xml.Serialization;
namespace Aras.Server.Core
{
	/// <summary>
	/// Where-used item.
	/// </summary>
	internal class WhereUsedItem : StructureItem
	{

		#region NonSerialized_Members
		private bool _showAsterics = false;
		#endregion
		#region Public_Properties

		internal bool ShowAsterics
		{
			set
			{
				_showAsterics = value;
			}
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="rs">A DataSet object.</param>
		internal WhereUsedItem(InnovatorDataSet rs)
			: base(rs)
		{
		}


		//***********************************************************************
		// Property: Keyed_name
		//***********************************************************************
		//Description:	Gets/sets a string value containing the keyed name of the
		//				where-used item.
		// Access: Public
		// Returns: String value.
		//***********************************************************************
		public override string KeyedName
		{
			get
			{
				string name = base.KeyedName;

				// When the flag is set, the name is shown with a leading "* " in front of the base
				// keyed name.
				if (_showAsterics)
				{
					name = "* " + name;
				}
				return name;
			}
			set
			{
				base.KeyedName = value;
			}
		}
		#endregion
	}
}
