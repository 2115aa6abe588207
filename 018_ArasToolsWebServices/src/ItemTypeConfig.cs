/*
 * Turns comma-separated property and action specs from the service configuration into per-type
 * models that later code reads to name generated types and members. Each ItemTypeConfig owns a
 * table of Property objects keyed by raw name, an action table, child types added through
 * AddSubtype, and ConfigPath entries that ServiceConfig appends. Item-typed properties keep their
 * target type inside the raw name as "name:Target", and MapType resolves that target through
 * WSGenerator.CurrentServiceConfig. An "id" String property is added whenever properties are
 * parsed or the two-argument constructor runs.
 */
using System;
using System.Xml;
using System.Collections;

namespace Aras.Tools.WebServices
{
	class Property
	{
		internal enum PType { String, Text, Integer, Float, Decimal, Boolean, Date, Item }

		/// <summary>
		/// For Item properties this holds "name:TargetType"; Name strips the target part and
		/// MapType reads it.
		/// </summary>
		private string name;		//internal name
		/// <summary>
		/// When null, Alias falls back to Name.
		/// </summary>
		private string alias;	//external name (for Web Services)
		private PType type;

		#region API

		internal Property()
		{
		}

		internal Property(string name, string alias, PType type)
		{
			this.name = name;
			this.alias = alias;
			this.type = type;
		}

		internal string RawName
		{
			get {
				return name;
			}
		}

		internal string Name
		{
			get {
				// Example: raw "owner:Identity" gives "owner".
				if (type == PType.Item) {
					string[] items = name.Split(':');
					return items[0].Trim();
				}
				return name;
			}
		}

		internal string Alias
		{
			get {
				if (alias == null) {
					return Name;
				}
				return alias;
			}
		}

		internal string FieldName
		{
			get {
				return "p_" + Name;
			}
		}

		/// <summary>
		/// Upper-cases the first character of Alias and replaces spaces with underscores, so "part
		/// number" becomes "Part_number".
		/// </summary>
		internal string PropertyName
		{
			get {
				string n0 = Alias[0].ToString().ToUpperInvariant();
				return n0 + Alias.Replace(' ', '_').Remove(0, 1);
			}
		}

		internal PType Type
		{
			get {
				return type;
			}
		}

		/// <summary>
		/// Value types map to nullable wrapper names. For Item, the target after ':' in this
		/// instance's raw name is looked up in the current service config, and that config's
		/// TypeName is returned, so the target must already be registered there.
		/// </summary>
		internal string MapType(PType propertyType)
		{
			switch (propertyType) {
				case PType.String:
				case PType.Text:
					return "string";

				case PType.Integer:
					return "NullableIntType";

				case PType.Float:
					return "NullableFloatType";

				case PType.Decimal:
					return "NullableDecimalType";

				case PType.Boolean:
					return "NullableBoolType";

				case PType.Date:
					return "NullableDateTimeType";

				case PType.Item:
					string[] items = name.Split(':');
					string itn = items[1];
					return ((ItemTypeConfig)WSGenerator.CurrentServiceConfig.ItemTypeConfigs[itn]).TypeName;
			}
			
			return null; //shouldn't happen
		}
		#endregion
	}
	
	/// <summary>
	/// Pairs a slash-separated path of type names with the plain property list selected along it.
	/// </summary>
	class ConfigPath
	{
		private string _path;
		private string _properties;

		internal ConfigPath(string path,string props)
		{
			_path = path;
			_properties = props;
		}

		internal string Path
		{
			get {
				return _path;
			}
		}

		internal string Properties
		{
			get {
				return _properties;
			}
		}
	}

	class ItemTypeConfig
	{
		internal const string sRelatedIdPropName = "related_id";

		private string _name;
		private string _alias;
		private Hashtable _properties = new Hashtable();
		private Hashtable _actions;
		private Hashtable _subtypes = new Hashtable();
		private ArrayList _cpaths = new ArrayList();
		/// <summary>
		/// Highest number of path segments among this type's config paths, raised by ServiceConfig
		/// as paths are read.
		/// </summary>
		private int _levels = 0;
	
		#region API

		internal ItemTypeConfig(string name, string alias)
		{
			_name = name;
			_alias = alias;
			if (!_properties.Contains("id")) {
				_properties.Add("id", new Property("id", "id", Property.PType.String));
			}
		}

		/// <summary>
		/// Update receives the alias and property spec, and SetProperties adds "id" even when props
		/// is empty.
		/// </summary>
		internal ItemTypeConfig(string name, string alias, string props)
		{
			_name = name;
			Update(alias, props);			
		}

		internal ItemTypeConfig(XmlNode tnode)
		{
			if (_name == null ) {
				_name = tnode.Attributes["name"].Value.Trim();
			}
			Update(tnode);
		}

		/// <summary>
		/// A missing or blank alias attribute keeps the current alias, so repeated type elements
		/// can merge.
		/// </summary>
		internal void Update(XmlNode tnode)
		{
			XmlAttribute tattalias = tnode.Attributes["alias"];
			string alias = null;
			if (tattalias != null) {
				alias = tattalias.Value.Trim();
				if (alias.Length > 0) {
					_alias = alias;
				}
			}
			
			SetProperties(tnode);
			SetActions(tnode);
		}

		/// <summary>
		/// A null alias keeps the current one; properties are merged, and names already present
		/// keep their first definition.
		/// </summary>
		internal void Update(string alias, string props)
		{
			if (alias != null) {
				_alias = alias;
			}
			SetProperties(props);
		}

		/// <summary>
		/// Hashtable.Add throws ArgumentException if a subtype with this name is already
		/// registered.
		/// </summary>
		internal void AddSubtype(string name, ItemTypeConfig itc)
		{
			_subtypes.Add(name, itc);
		}

		/// <summary>
		/// Example: paths "Part/Part BOM" and "Document" give ".|Part/Part BOM|Document"; no paths
		/// give an empty string.
		/// </summary>
		internal string GetAMLConfigPath()
		{
			if (ConfigPaths.Count == 0) {
				return string.Empty;
			}

			string cpath = ".";
			foreach (ConfigPath cp in ConfigPaths) {
				cpath += string.Format(System.Globalization.CultureInfo.InvariantCulture, "|{0}", cp.Path);
			}
			return cpath;
		}

		/// <summary>
		/// Property names are joined with ", " in Hashtable enumeration order, which is not
		/// declaration order. Unless this_only is set, "|props" is appended per config path, e.g.
		/// "id, name|related_id( name )".
		/// </summary>
		internal string GetSelectList(bool this_only)
		{
			string res = string.Empty;

			bool first = false;
			Property p;
			foreach (DictionaryEntry de in Properties) {
				p = (Property)de.Value;
				if (first) {
					res += ", ";
				} else {
					first = true;
				}
				res += p.Name;
			}
		
			if ( !this_only && ConfigPaths.Count > 0) {
				foreach (ConfigPath cp in ConfigPaths) {
					res += string.Format(System.Globalization.CultureInfo.InvariantCulture, "|{0}", cp.Properties);
				}
			}
			return res;
		}

		internal bool HasItemProperties()
		{
			foreach (DictionaryEntry de in _properties) {
				Property p = (Property)de.Value;
				if (p.Type == Property.PType.Item) {
					return true;
				}
			}
			return false;
		}

		internal ICollection GetItemProperties()
		{
			ArrayList plist = new ArrayList(4);
			foreach (DictionaryEntry de in _properties) {
				Property p = (Property)de.Value;
				if (p.Type == Property.PType.Item) {
					plist.Add(p);
				}
			}
			return plist;
		}

		/// <summary>
		/// Builds raw name "related_id:Target" so the property is Item-typed and MapType resolves
		/// it to the related type; a second call throws because the key already exists.
		/// </summary>
		internal void SetRelatedIdProperty(ItemTypeConfig itc)
		{
			_properties.Add(sRelatedIdPropName, new Property(string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}:{1}", sRelatedIdPropName, itc.Name), sRelatedIdPropName, Property.PType.Item));
		}

		internal string Name
		{
			get {
				return _name;
			}
		}

		internal string Alias
		{
			get {
				if (_alias == null) {
					return _name;
				}
				return _alias;
			}
			set {
				 _alias = value;
			}
		}

		/// <summary>
		/// Example: alias "Part BOM" gives "Part_BOM", and VarName then gives "part_bom".
		/// </summary>
		internal string TypeName
		{
			get {
				return Alias.Replace(' ', '_');
			}
		}

		internal string VarName
		{
			get {
				return TypeName.ToLowerInvariant();
			}
		}

		internal Hashtable Properties
		{
			get {
				return _properties;
			}
		}

		internal Hashtable Actions
		{
			get {
				return _actions;
			}
		}

		internal Hashtable Subtypes
		{
			get {
				return _subtypes;
			}
		}

		internal int Levels
		{
			get {
				return _levels;
			}
			set {
				_levels = value;
			}
		}

		internal ArrayList ConfigPaths
		{
			get {
				return _cpaths;
			}
		}
		#endregion

		#region Helper methods
		/// <summary>
		/// Reads a comma list from the "actions" child. The four standard actions are stored
		/// lower-cased under their own name. Any other entry is keyed by its text before ':' and
		/// stores the whole trimmed entry. A repeated key throws ArgumentException.
		/// </summary>
		private void SetActions(XmlNode tnode)
		{
			if (_actions == null) {
				_actions = new Hashtable();
			}

			XmlNode actions = tnode.SelectSingleNode("actions");
			if (actions != null) {
				string[] theActions = actions.InnerText.Split(new char[] {','});
				foreach (string theAction in theActions) {
					string _theAction = theAction.ToLowerInvariant().Trim();
					switch(_theAction) {
						case "get":
						case "add":
						case "edit":
						case "delete":
							_actions.Add(_theAction, _theAction);
							break;
						default:
							string[] pvalue = theAction.Split(':');
							string pkey = pvalue[0].Trim();
							_actions.Add(pkey, theAction.Trim());
							break;
					}
				}
			}
		}

		private void SetProperties(XmlNode tnode)
		{
			XmlNode props = tnode.SelectSingleNode("properties");
			string pvalues = null;
			if (props != null) {
				pvalues = props.InnerText;
			}
			SetProperties(pvalues);
		}

		/// <summary>
		/// Spec format is "name{alias}:type" separated by commas, e.g. "item_number{Number}:String,
		/// owner:Identity".
		/// </summary>
		private void SetProperties(string pvalue)
		{
			if (pvalue != null && pvalue.Trim().Length > 0) {
				string[] props = pvalue.Split(',');
				foreach (string p in props) {
					string pname = null;
					string palias = null;
					string[] pnamealias = p.Split(':');
					int pindex = pnamealias[0].IndexOf("{", StringComparison.OrdinalIgnoreCase);
					int pindex2 = pnamealias[0].IndexOf("}", StringComparison.OrdinalIgnoreCase);
					// An opening brace without a closing one is rejected, because the alias
					// substring needs both positions.
					if (pindex > -1) {
						if (pindex2 == -1) {
							throw new FormatException(string.Format(System.Globalization.CultureInfo.CurrentCulture, "Wrong format for property '{0}' in type '{1}'", p, _name));
						}
						pname = pnamealias[0].Substring(0, pindex).Trim();
						palias = pnamealias[0].Substring(pindex+1, pindex2-pindex-1).Trim();
					} else {
						pname = palias = pnamealias[0].Trim();
					}
						
					Property.PType ptype = Property.PType.String;
					if (pnamealias.Length > 1) {
						string ptypeVal = pnamealias[1].ToUpperInvariant().Trim();
						switch (ptypeVal) {
							case "STRING":
								ptype = Property.PType.String;
								break;
							
							case "INTEGER":
								ptype = Property.PType.Integer;
								break;

							case "TEXT":
								ptype = Property.PType.Text;
								break;
							
							case "FLOAT":
								ptype = Property.PType.Float;
								break;

							case "DECIMAL":
								ptype = Property.PType.Decimal;
								break;

							case "BOOLEAN":
								ptype = Property.PType.Boolean;
								break;
						
							case "DATE":
								ptype = Property.PType.Date;
								break;
						
							// Any unknown type word is read as a target type name, so
							// "owner:Identity" becomes an Item property with raw name
							// "owner:Identity".
							default:
								ptype = Property.PType.Item;
								pname = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}:{1}", pname, pnamealias[1].Trim());
								break;
						}
					}
					// Empty names are skipped, and the first definition of a name wins over later
					// ones.
					if (pname.Length > 0 && !_properties.Contains(pname)) {
						_properties.Add(pname, new Property(pname, palias, ptype));
					}
				}
			}

			//id should always be there
			if (!_properties.Contains("id")) {
				// Added last so a spec that already defines "id" keeps its own version.
				_properties.Add("id", new Property("id", "id", Property.PType.String));
			}
		}
		#endregion
	}
}
