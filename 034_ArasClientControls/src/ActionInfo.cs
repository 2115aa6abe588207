/*
 * Holds a name and display label pair, usually built from a server item of type "Value" whose
 * "value" and "label" properties become Name and Label.
 */
using System;
using Aras.Client.Controls.Experimental;
using System.Windows.Forms;

namespace Aras.Client.Controls
{
	internal class ActionInfo
	{
		public const string Custom = "Custom";	
	
		#region Data	
		protected string m_name;
		string _label;
		#endregion
		
		#region Construction
		protected ActionInfo(string name, string label)
		{
			_label = label;
			m_name = name;
		}
		#endregion

		#region Public Properties		
		public string Name
		{
			get
			{
				return m_name;
			}
		}

		public string Label
		{
			get { return _label; }
		}
		#endregion
		
		#region Public Methods

		#region Action Support
        /// <summary>
        /// Checks in order (null, error item, then type other than "Value") and throws before any
        /// property is read, so a returned instance always comes from a valid Value item.
        /// </summary>
        public static ActionInfo IOM_FromItem(Aras.IOM.Item item)
		{
			if (item == null)
				throw new ArgumentNullException("item");
			if (item.isError())
			{
				throw new ArgumentException("Must be valid Value", "item");
			}
			if (item.getType() != "Value")
			{
				throw new ArgumentException("Must be Value", "item");
			}

            return new ActionInfo(item.getProperty("value"),
                                  item.getProperty("label"));
		}
		#endregion

        /// <summary>
        /// Returns the label, not the name.
        /// </summary>
        public override string ToString()
        {
            return _label;
        }
		#endregion
	}
}
