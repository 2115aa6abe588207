/*
 * Extends BasePostModel with FieldInfo and PropInfo strings.
 */
namespace Models
{
	public class FieldPostModel : BasePostModel
	{
		public string FieldInfo { get; set; }
		public string PropInfo { get; set; }
	}
}
