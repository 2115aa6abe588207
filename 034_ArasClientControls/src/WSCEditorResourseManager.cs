namespace Aras.Client.Controls
{
	/// <summary>
	/// The editor's strings by name, from the WSCEditorStrings resource in the culture that
	/// WSCEditorStrings.Culture names (none: the current UI culture).
	/// </summary>
	internal static class WSCEditorResourseManager
	{
		public static string GetString(string name)
		{
			return WSCEditorStrings.ResourceManager.GetString(name, WSCEditorStrings.Culture);
		}
	}
}
