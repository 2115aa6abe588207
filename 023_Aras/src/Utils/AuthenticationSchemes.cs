using System;
namespace Aras.Utils
{
	// Note: Flags because you can create a combination, ie.
	// AuthenticationSchemes.Negotiate | AuthenticationSchemes.Ntlm
	
    [Flags]
	internal enum AuthenticationSchemes
	{
		/// <summary>
		/// Zero, so test it by equality; a bitwise AND with None always yields zero.
		/// </summary>
		None    =0x0000,
	  
		/// <summary>
		/// Each value is a distinct bit, so schemes combine with |.
		/// </summary>
		Digest	=0x0001,
	  
		Negotiate  =0x0002,
	  
		Ntlm	   =0x0004,
	  
		Basic	  =0x0008,
	  
		Anonymous  =0x0010,
	   
		IntegratedWindowsAuthentication =0x0020
	}
}
