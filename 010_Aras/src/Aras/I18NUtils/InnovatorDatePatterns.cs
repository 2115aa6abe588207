/*
 * Names date display patterns, each a separate bit, with undefined as zero.
 */
namespace Aras.I18NUtils
{
	internal enum InnovatorDatePatterns
	{
		undefined = 0,
		short_date = 1,
		short_date_time = 2,
		long_date = 4,
		long_date_time = 8
	}
}
