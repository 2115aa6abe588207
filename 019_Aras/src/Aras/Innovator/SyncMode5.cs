namespace Aras.Innovator
{
	/// <summary>
	/// The browser's "check for newer versions of stored pages" setting: the DWORD value SyncMode5
	/// under HKCU\Software\Microsoft\Windows\CurrentVersion\Internet Settings, which
	/// SpecialIE7Settings reads into this type, compares and writes back.
	/// </summary>
	public enum SyncMode5
	{
		/// <summary>No value is required: the configuration leaves the setting as the user has it.</summary>
		LeaveAsIs = -2,
		/// <summary>The value is not in the registry (the same marker as AllowWindowReuse.IsAbsent).</summary>
		IsAbsent = -1,
		Never = 0,
		OnIEStart = 2,
		EveryVisit = 3,
		Automatically = 4,
		/// <summary>The configuration's name for Automatically.</summary>
		Auto = Automatically
	}
}
