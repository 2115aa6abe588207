using System.Collections.Generic;
using System.Globalization;
using System.Web.Script.Serialization;

namespace Models.Helpers
{
	/// <summary>
	/// Reads a posted JSON object into a dictionary. String values stay as they are; for an item
	/// type each value is the item's AML, read with SerializeUtils. Empty input gives an empty
	/// dictionary.
	/// </summary>
	public static class JsonDictionary<T>
	{
		public static Dictionary<string, T> ParseDictionary(string json)
		{
			var result = new Dictionary<string, T>();
			if (string.IsNullOrEmpty(json))
				return result;
			foreach (var pair in new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(json))
			{
				string value = System.Convert.ToString(pair.Value, CultureInfo.InvariantCulture);
				result[pair.Key] = typeof(T) == typeof(string) ? (T)(object)value : SerializeUtils.GetItemFromAml<T>(value);
			}
			return result;
		}
	}
}
