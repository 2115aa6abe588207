/*
 * Builds the same FormRenderModel as FormController.PostForm from posted AML strings. It renders
 * FormInstance directly in the POST response, with no cache or token cookie involved.
 */
using System;
using System.Linq;
using System.Web.Mvc;
using Models;
using Models.AML.ItemTypes;
using Models.AML.ItemTypes.Custom;
using Models.Helpers;

namespace Controllers
{
	public class TestController: Controller
	{
		[ValidateInput(false)]
		[HttpPost]
		public ViewResult PostForm(FormPostModel arguments)
		{
			if(arguments == null)
			{
				throw new ArgumentNullException("arguments");
			}
			JSInfo jsInfo = SerializeUtils.GetItemFromAml<JSInfo>(arguments.JSInfo);
			// An empty ItemTypeInfo yields a placeholder flagged IsNull, and the other AML strings
			// are parsed unconditionally. Each AllLanguages relationship item must be a Language,
			// or the cast throws InvalidCastException.
			FormRenderModel model = new FormRenderModel
				{
					FormInfo = SerializeUtils.GetItemFromAml<Form>(arguments.FormInfo),
					AllLanguages = SerializeUtils.GetItemFromAml<Item>(arguments.AllLanguages).Relationships.Items.Select(item => (Language) item).ToList(),
					ItemTypeInfo = !string.IsNullOrEmpty(arguments.ItemTypeInfo) ? SerializeUtils.GetItemFromAml<ItemType>(arguments.ItemTypeInfo) : new ItemType { IsNull = true },
					ListInfo = SerializeUtils.GetItemFromAml<Item>(arguments.ListInfo).Relationships.Items.ToList(),
					FilterListInfo = SerializeUtils.GetItemFromAml<Item>(arguments.FilterListInfo).Relationships.Items.ToList(),
					ForeignInfo = JsonDictionary<Property>.ParseDictionary(arguments.ForeignInfo),
					ResourceInfo = JsonDictionary<string>.ParseDictionary(arguments.ResourceInfo),
					JSInfo = jsInfo
				};
			return View("FormInstance", model);
		}
	}
}
