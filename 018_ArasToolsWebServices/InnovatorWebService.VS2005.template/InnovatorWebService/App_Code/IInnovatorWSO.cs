using Aras.IOM;

namespace Aras.Tools.WebServices
{
	/// <summary>
	/// A typed web-service object: the generator writes one class of this kind for every item type
	/// of service.config.
	/// </summary>
	public interface IInnovatorWSO
	{
		Item ConvertToItem(Innovator innovator, string action, int levels);
	}

	public enum StdAction { Get, Add, Edit, Delete }

	/// <summary>
	/// The AML action names of the standard actions.
	/// </summary>
	public static class InnAction
	{
		public static string StdAction(StdAction action)
		{
			switch (action)
			{
				case WebServices.StdAction.Add:
					return "add";
				case WebServices.StdAction.Edit:
					return "edit";
				case WebServices.StdAction.Delete:
					return "delete";
				default:
					return "get";
			}
		}
	}

	// The value types that the generated classes use in compat mode (service compatmode="true").
	public class NullableInt { [System.Xml.Serialization.XmlText] public int Value; }
	public class NullableFloat { [System.Xml.Serialization.XmlText] public float Value; }
	public class NullableDecimal { [System.Xml.Serialization.XmlText] public decimal Value; }
	public class NullableBool { [System.Xml.Serialization.XmlText] public bool Value; }
	public class NullableDateTime { [System.Xml.Serialization.XmlText] public System.DateTime Value; }
}
