/*
 * Loads the service XML file and builds a table of ItemTypeConfig objects keyed by type name. Each
 * "type" element is created or merged, then its "config_path" elements are parsed into chains of
 * subtypes ending in a type or a relationship with a related type. Every type named by an Item
 * property is also registered, so later lookups such as Property.MapType can find it. Init must
 * run before ItemTypeConfigs is read.
 */
using System;
using System.Xml;
using System.Collections;

namespace Aras.Tools.WebServices
{
	#region Service Config classes
	class ServiceConfig
	{
		/// <summary>
		/// Used when Init gets no path; XmlDocument.Load resolves this relative name against the
		/// current directory.
		/// </summary>
		private const string _scfile = "service.config";
		private Hashtable _types = new Hashtable();
		private bool compMode = false;
	
		#region API

		internal ServiceConfig()
		{
		}

		internal void Init(string sconfig_path)
		{
			if (sconfig_path == null || sconfig_path.Trim().Length == 0) {
				sconfig_path = _scfile;
			}

			XmlDocument scdoc = new XmlDocument();
			scdoc.Load(sconfig_path);
			
			XmlNode rnode = scdoc.DocumentElement;

			XmlAttribute scatt = rnode.Attributes["compatmode"];
			// The compatmode attribute is compared case-insensitively against "TRUE"; any other
			// value leaves the mode off.
			if (scatt != null && scatt.Value.ToUpperInvariant() == "TRUE")
			{
				compMode = true;
			}
			
			XmlNodeList tlist = rnode.SelectNodes("type");
			foreach (XmlNode tnode in tlist) {
				InitType(tnode);
			}
		}

		internal Hashtable ItemTypeConfigs
		{
			get {
				return _types;
			}
		}

		internal bool NullableCompatMode
		{
			get {
				return compMode;
			}
		}
		#endregion

		#region Helper methods
		/// <summary>
		/// Path format is "Type{Alias}/.../Last{Alias}(Related{Alias})", and backslashes are
		/// accepted as separators. Intermediate segments become subtypes chained under the
		/// element's type. The last segment gets the "properties" spec, or, when a related type is
		/// given in parentheses, the related type gets the spec and the last segment only gets an
		/// alias and a related_id property.
		/// </summary>
		private void InitType(XmlNode tnode)
		{
			XmlAttribute tatt = tnode.Attributes["name"];
			if (tatt == null) {
				// ThrowError always throws, which is why the following line can dereference tatt.
				ThrowError("Wrong format of the configuration file: 'type' doesn't have a name");
			}
			string tname = tatt.Value;

			// A type already created from an earlier path or element is updated instead of
			// replaced.
			ItemTypeConfig itc = (ItemTypeConfig)_types[tname];
			if (itc == null) {
				itc = new ItemTypeConfig(tnode);
				_types.Add(tname, itc);
			} else {
				itc.Update(tnode);
			}
			RegisterTypesForItemProperties(itc);

			// check if there are configpaths defined for the type
			XmlNodeList cnodes = tnode.SelectNodes("config_path");
			if (cnodes != null && cnodes.Count > 0) {
				string cpath;
				string cprops;
				string cpropsID;

				foreach (XmlNode cnode in cnodes) {
				
					// path
					cpath = string.Empty;
					XmlAttribute catt = cnode.Attributes["path"];
					if (catt == null) {
						ThrowError(string.Format(System.Globalization.CultureInfo.CurrentCulture, "Wrong format of the configuration file: attribute 'path' is missing in 'config_path' tag of type '{0}'", tname));
					} else {
						cpath = catt.Value;
					}

					// properties
					XmlAttribute patt = cnode.Attributes["properties"];
					if (patt == null) {
						// Without a properties attribute only "id" is selected along the path.
						cprops = "id";
					} else {
						cprops = patt.Value;
					}
					
					// path config
					string fullPath = string.Empty;
						
					// associate or create config paths
					ItemTypeConfig pitc = itc;
					string[] paths = cpath.Replace('\\', '/').Split('/');
					// Levels counts every segment, e.g. "Part/Part BOM(Part)" gives 2.
					if (paths.Length > itc.Levels) {
						itc.Levels = paths.Length;
					}

					string patho, aliaso;
					// Stops before the last segment, which is parsed separately for its
					// parenthesised related type.
					for (int j = 0; j < paths.Length-1; j++) {
						patho = paths[j];
						aliaso = null;
						int pindex1 = paths[j].IndexOf("{", StringComparison.OrdinalIgnoreCase);
						int pindex5 = paths[j].IndexOf("}", StringComparison.OrdinalIgnoreCase);
						if (pindex1 > -1) {
							if (pindex5 == -1) {
								ThrowError(string.Format(System.Globalization.CultureInfo.CurrentCulture, "Wrong format of an alias in the 'config_path' of type '{0}'", itc.Name));
							}
							patho = paths[j].Substring(0, pindex1).Trim();
							aliaso = paths[j].Substring(pindex1+1, pindex5-pindex1-1).Trim();
						} else {
							patho = paths[j].Trim();
						}
						ItemTypeConfig _pitc = (ItemTypeConfig)_types[patho];
						if (_pitc == null) {
							_pitc = new ItemTypeConfig(patho, aliaso);
							_types.Add(patho, _pitc);
						} else if (aliaso != null) {
							_pitc.Alias = aliaso;
						}
						
						if (fullPath.Length > 0) {
							fullPath += "/";
						}
						fullPath += patho;
						pitc.AddSubtype(patho, _pitc);
						pitc = _pitc;
					}
						
					// the last node
					string pathe = paths[paths.Length-1];
					string assocvals = null;
					string assoc = null;
					bool isassocref = false;
					int pindex = pathe.IndexOf("(", StringComparison.OrdinalIgnoreCase);
					int pindex4 = pathe.IndexOf(")", StringComparison.OrdinalIgnoreCase);
					if (pindex > -1) {
						if (pindex4 == -1) {
							ThrowError(string.Format(System.Globalization.CultureInfo.CurrentCulture, "Wrong format of the attribute 'path' = '{0}' of type '{1}'", cpath, itc.Name));
						}
						assoc = pathe.Substring(0, pindex).Trim();
						assocvals = pathe.Substring(pindex+1, pindex4-pindex-1).Trim();
					} else {
						assoc = pathe;
					}
					// Empty parentheses count as no related type.
					isassocref = (assocvals != null && assocvals.Length > 0) ? true : false;

					string dtypename = null;
					string daliasname = null;

					// the 1st part of "path"
					int pindex2 = assoc.IndexOf("{", StringComparison.OrdinalIgnoreCase);
					int pindex3 = assoc.IndexOf("}", StringComparison.OrdinalIgnoreCase);
					if (pindex2 > -1) {
						if (pindex3 == -1) {
							ThrowError(string.Format(System.Globalization.CultureInfo.CurrentCulture, "Wrong format of the attribute 'path' = '{0}' of type '{1}'", cpath, itc.Name));
						}
						dtypename = assoc.Substring(0, pindex2).Trim();
						daliasname = assoc.Substring(pindex2+1, pindex3-pindex2-1).Trim();
					} else {
						dtypename = assoc.Trim();
					}
					ItemTypeConfig ditc = (ItemTypeConfig)_types[dtypename];
					if (ditc == null) {
						// For a relationship, the property spec goes to the related type, so the
						// relationship type is created with an alias only.
						if (isassocref) {
							ditc = new ItemTypeConfig(dtypename, daliasname);
						} else {
							ditc = new ItemTypeConfig(dtypename, daliasname, cprops);
						}
						_types.Add(dtypename, ditc);
					} else if (isassocref) {
						if (daliasname != null) {
							ditc.Alias = daliasname;
						}
					} else {
						ditc.Update(daliasname, cprops);
					}
					if (!isassocref) {
						RegisterTypesForItemProperties(ditc);
					}

					if (fullPath.Length > 0) {
						fullPath += "/";
					}
					fullPath += dtypename;
					pitc.AddSubtype(dtypename, ditc);

					// Example: "Part BOM{BOM}(Part{Component})" with props "item_number:String,
					// name{Title}" puts those properties on Part and gives the path properties
					// "related_id( item_number, name )".
					if (isassocref) {
						// the 2nd part of "path" 
						string atname = null;
						string aaname = null;
						pindex = assocvals.IndexOf("{", StringComparison.OrdinalIgnoreCase);
						pindex2 = assocvals.IndexOf("}", StringComparison.OrdinalIgnoreCase);
						if (pindex > -1) {
							if (pindex2 == -1) {
								ThrowError(string.Format(System.Globalization.CultureInfo.CurrentCulture, "Wrong format of the attribute 'path' = '{0}' of type '{1}'", cpath, itc.Name));
							}
							atname = assocvals.Substring(0, pindex).Trim();
							aaname = assocvals.Substring(pindex+1, pindex2-pindex-1).Trim();
						} else {
							atname = assocvals;
						}
						ItemTypeConfig aitc = (ItemTypeConfig)_types[atname];
						if (aitc == null) {
							aitc = new ItemTypeConfig(atname, aaname, cprops);
							_types.Add(atname, aitc);

							RegisterTypesForItemProperties(aitc);
						} else {
							aitc.Update(aaname, cprops);
							RegisterTypesForItemProperties(aitc);
						}

						cpropsID = string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}( {1} )", ItemTypeConfig.sRelatedIdPropName, RemoveTypeFromPropertyDefinition(cprops));

						ditc.SetRelatedIdProperty(aitc);
					} else {
						cpropsID = RemoveTypeFromPropertyDefinition(cprops);
					}
					
					// Path configs
					ConfigPath cp = new ConfigPath(fullPath, cpropsID);
					itc.ConfigPaths.Add(cp);
				}
			}
		}	
		
		/// <summary>
		/// Every Item property's target gets an empty config holding only "id" if it is not present
		/// yet, whether or not any actions are configured for it.
		/// </summary>
		private void RegisterTypesForItemProperties(ItemTypeConfig itc)
		{
			// search item type properties 
			// and register their types regardless of the actions
			// because they are required to define relationships
			ICollection icol = itc.GetItemProperties();
			foreach (Property p in icol) {
				if (p.Type == Property.PType.Item) {
					string pn = p.RawName.Split(':')[1];
					if (_types[pn] == null) {
						_types.Add(pn, new ItemTypeConfig(pn, null));
					}
				}
			}
		}
		
		private static void ThrowError(string msg)
		{
			throw new Exception(msg);
		}
		
		/// <summary>
		/// Lower-cases each entry and drops its type and alias, e.g. "Item_Number{Num}:String,
		/// Owner:Identity" gives "item_number, owner".
		/// </summary>
		private static string RemoveTypeFromPropertyDefinition(string pvalue) 
		{
			string ret = string.Empty;
			string[] props = pvalue.Split(new char[] {','});
			for (int i = 0; i < props.Length; i++) {
				string prop = props[i];
				string[] pv = prop.ToLowerInvariant().Trim().Split(':');
				int pindex1 = pv[0].IndexOf("{", StringComparison.OrdinalIgnoreCase);
				if (pindex1 > -1) {
					ret += pv[0].Substring(0, pindex1).Trim();
				} else {
					ret += pv[0].Trim();
				}
				if (i < props.Length-1) {
					ret += ", ";
				}
			}
			return ret;
		}
		#endregion
	}
	#endregion
}
