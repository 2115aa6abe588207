/*
 * Extends BasePostModel with a single FormInfo string.
 */
namespace Models
{
	public class FormPostModel : BasePostModel
	{
		public string FormInfo { get; set; }
	}
}
