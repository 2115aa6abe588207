/*
 * Holds seven string properties that FieldPostModel and FormPostModel inherit; nothing here parses
 * or checks their contents.
 */
namespace Models
{
	public class BasePostModel
	{
		public string JSInfo { get; set; }
		public string ItemTypeInfo { get; set; }
		public string AllLanguages { get; set; }
		public string ForeignInfo { get; set; }
		public string ListInfo { get; set; }
		public string FilterListInfo { get; set; }
		public string ResourceInfo { get; set; }
	}
}
