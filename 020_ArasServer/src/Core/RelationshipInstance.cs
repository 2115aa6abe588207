
namespace Aras.Server.Core
{
	/// <summary>
	/// Very trivial class for representing a relationship item exposing a
	/// few properties.
	/// </summary>
	internal class RelationshipInstance
	{
		/// <summary>
		/// Both fields are set once in the constructor and never change.
		/// </summary>
		private readonly string _id;
		private readonly string _relatedId;
		
		internal RelationshipInstance(IInnovatorDataSet rs)
		{
			_id = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["id"]);
			// The two-argument indexer is passed null, while "id" is read with a plain indexer, so
			// related_id may be absent or empty.
			_relatedId = Aras.VisualBasic.CompilerServices.Conversions.ToString(rs["related_id", null]);
		}
		
		internal string Id { get { return _id; } }
		internal string RelatedId { get { return _relatedId; } }
	}
}
