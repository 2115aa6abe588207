/*
 * Holds fixed identity ids as static read-only properties, each returning a constant 32-character
 * hexadecimal string. The class cannot be instantiated, so the values are read only through the
 * type name, such as SysIdentities.World.
 */
namespace Aras.Server.Core
{
	internal sealed class SysIdentities
	{
		#region Constructors

		/// <summary>
		/// The constructor is private and empty, so no instance can be created and every member is
		/// reached statically.
		/// </summary>
		private SysIdentities()
		{ }

		#endregion

		#region Public Properties

		/// <summary>
		/// Each value is upper-case hex with no dashes, so an ordinal comparison matches only ids
		/// written in exactly that form.
		/// </summary>
		internal static string Administrators
		{
			get { return "2618D6F5A90949BAA7E920D1B04C7EE1"; }
		}

		internal static string Creator
		{
			get { return "8FE5430B42014D94AE83246F299D9CC4"; }
		}

		internal static string Manager
		{
			get { return "9200A800443E4A5AAA80D0BCE5760307"; }
		}

		internal static string Owner
		{
			get { return "538B300BB2A347F396C436E9EEE1976C"; }
		}

		internal static string Super_User
		{
			get { return "6B14D33C4A7D41C188CCF2BC15BD01A3"; }
		}

		internal static string World
		{
			get { return "A73B655731924CD0B027E4F4D5FCC0A9"; }
		}

		internal static string History_Daemon
		{
			get { return "0FFE0FD8B7254B47AF5DA4832B0CF58F"; }
		}

		internal static string Conversion_Manager
		{
			get { return "694C8B27E5D940DAA8BD336E45EC3A63"; }
		}

		internal static string Authenticators
		{
			get { return "1F34B37637F546D39C52823582AB708F"; }
		}

		internal static string Team
		{
			get { return "275764859FDE49AF817571E8BFD8CBB5"; }
		}

		internal static string Team_Manager
		{
			get { return "60EBF9D1BB584921A73FA2F8D74DAF80"; }
		}

		internal static string Team_Member
		{
			get { return "7635594273054F2BA32C1CADB31FD413"; }
		}

		internal static string Team_Guest
		{
			get { return "65ABF0DF1F764001A2A91934910ED93D"; }
		}

		internal static string File_Administrators
		{
			get	{ return "4ACA79F318F7448A955AE595511AC789"; }
		}
		#endregion
	}
}
