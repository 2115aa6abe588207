/*
 * Public license kinds: Unlimited is 0 and Verified is 1.
 */
namespace Enums {
	public enum LicenseType {
		Unlimited, Verified
	}
}
