/*
 * Holds one access row read from the database (its own id, the id in RELATED_ID and a can-get
 * flag) and gives both ids as its cache dependencies, so a change to either item affects the
 * cached entry.
 */
using System;
using Aras.IOME;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
	[Serializable]
	internal class AccessInfo : ICacheable
	{
		private string _id;
		private string _relatedId;
		private bool _canGet;

		#region Internal interface

		internal string Id
		{
			get
			{
				return _id;
			}
		}

		internal string RelatedId
		{
			get
			{
				return _relatedId;
			}
		}

		internal bool CanGet
		{
			get
			{
				return _canGet;
			}
		}

		//Constructor: DataSetFrom DB
		internal AccessInfo(IInnovatorDataSet rs)
		{
			this._id = Conversions.ToString(rs["ID"]);
			this._relatedId = Conversions.ToString(rs["RELATED_ID"]);
			// A missing CAN_GET column reads as false instead of failing.
			this._canGet = Conversions.ToBoolean(rs["CAN_GET", false]);
		}

		#endregion Internal interface

		#region ICacheable interface implementation
		public string[] GetGuidsItemDependsOn()
		{
			return new string[] { this.Id, this.RelatedId};
		}
		#endregion ICacheable interface implementation
	}
}
