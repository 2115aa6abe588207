using System;
using System.Web;
using System.Configuration;
using Microsoft.Win32;
using System.Reflection;

namespace Aras.Vault.Core
{
	/// <summary>
	/// Mime Type Module Configuration Section defines configuration section for mimeTypeModule.config file.
	// [<mimeTypeModule>
	// <allMimeTypes>
	// <mimeType value="text/css">
	// <headers>
	// <header name="Content-Type" value="text/css; charset=utf-8" />
	// </headers>
	// </mimeType>
	// </allMimeTypes>
	// </mimeTypeModule>]
	/// </summary>
	public class MimeTypeModuleConfigurationSection : ConfigurationSection
	{
		/// <summary>
		/// The empty name marks the default collection, so mimeType elements are read directly
		/// under the section element.
		/// </summary>
		[ConfigurationProperty("", IsKey = false, IsDefaultCollection = true, IsRequired = false)]
        public MimeTypes MimeTypeCollection
        {
            get { return (MimeTypes)base[String.Empty]; }
        }
	}

	/// <summary>
	/// Defines configuration section (set) in element collection to work for mime types
	/// </summary>
	[ConfigurationCollection(typeof(MimeType), CollectionType = ConfigurationElementCollectionType.BasicMapAlternate)]
	public class MimeTypes : ConfigurationElementCollection
	{
		internal const string ItemPropertyName = "mimeType";

		public override ConfigurationElementCollectionType CollectionType
		{
			get { return ConfigurationElementCollectionType.BasicMapAlternate; }
		}

		protected override String ElementName
		{
			get { return ItemPropertyName; }
		}

		protected override bool IsElementName(string elementName)
		{
			return elementName == ItemPropertyName;
		}

		protected override object GetElementKey(ConfigurationElement element)
		{
			// Entries are keyed by the mime type string.
			return ((MimeType)element).Value;
		}

		protected override ConfigurationElement CreateNewElement()
		{
			return new MimeType();
		}

		public override bool IsReadOnly()
		{
			return false;
		}
	}

	/// <summary>
	/// Defines configuration MimeType section (element)
	/// </summary>
	public class MimeType : ConfigurationElement
	{
		/// <summary>
		/// value attribute in MimeType
		/// </summary>
		[ConfigurationProperty("value", IsRequired = true)]
		public String Value
		{
			get { return (String)this["value"]; }
		}

		/// <summary>
		/// Headers element in MimeType
		/// </summary>
		[ConfigurationProperty("headers")]
		public Headers Headers
		{
			get { return (Headers)this["headers"]; }
		}
	}

	/// <summary>
	/// Defines configuration section (set) in element collection to work as Headers collection
	/// </summary>
	[ConfigurationCollection(typeof(Header))]
	public class Headers : ConfigurationElementCollection
	{
		protected override object GetElementKey(ConfigurationElement element)
		{
			// Entries are keyed by header name, so each name is applied at most once per mime
			// type.
			return ((Header)element).Name;
		}

		protected override ConfigurationElement CreateNewElement()
		{
			return new Header();
		}
	}

	/// <summary>
	/// Configuration Header section
	/// </summary>
	public class Header : ConfigurationElement
	{
		/// <summary>
		/// Value attribute in Header element
		/// </summary>
		[ConfigurationProperty("value", IsRequired = true)]
		public String Value
		{
			get { return (String)this["value"]; }
		}

		/// <summary>
		/// Name attribute in Header element
		/// </summary>
		[ConfigurationProperty("name", IsRequired = true)]
		public String Name
		{
			get { return (String)this["name"]; }
		}
	}

	/// <summary>
	/// The module that executes before an HTTP handler processes a client request.
	/// The module handling for defined mime types files
	/// </summary>
	public class MimeTypeModule : IHttpModule
	{
		private static void EndRequestHandler(Object sender, EventArgs e)
		{
			HttpApplication application = (HttpApplication)sender;
			// Null when the section is not registered, in which case the module leaves the
			// response unchanged.
			MimeTypeModuleConfigurationSection section = (MimeTypeModuleConfigurationSection)ConfigurationManager.GetSection("mimeTypeModule");

			if (application != null && !String.IsNullOrEmpty(application.Context.Response.ContentType) && section != null && section.MimeTypeCollection != null)
			{
				String contentType = application.Context.Response.ContentType;

				foreach (MimeType mimeType in section.MimeTypeCollection)
				{
					// find for specified mime types
					if (contentType == mimeType.Value)
					{
						// get current version of IIS workstation by registry key
						foreach (Header header in mimeType.Headers)
						{
							// The registry is read again for every header on every matching
							// response; with no InetStp key, no header is touched.
							using (Microsoft.Win32.RegistryKey componentsComponentsSubKey = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\InetStp", false))
							{
								if (componentsComponentsSubKey != null)
								{
									// A missing MajorVersion yields -1, which takes the non-IIS 6
									// branch.
									int iisMajorVersion = (int)componentsComponentsSubKey.GetValue("MajorVersion", -1);
									String existingHeaderValue = "";

									// IIS 6.0
									if (iisMajorVersion == 6)
									{
										// use reflectoin to slove IIS6 custom headers
										Type type = application.Context.Response.GetType();
										// Response.Headers is unavailable outside the integrated
										// pipeline, so on IIS 6 the response's private header list
										// is read and edited in place by reflection.
										System.Collections.ArrayList arrayList = (System.Collections.ArrayList)type.InvokeMember("_customHeaders", BindingFlags.Instance | BindingFlags.GetField | BindingFlags.NonPublic, null, application.Context.Response, null);
										foreach (object customHeader in arrayList)
										{
											PropertyInfo propertyInfo = customHeader.GetType().GetProperty("Name", BindingFlags.Instance | BindingFlags.NonPublic);
											String headerName = (String)propertyInfo.GetValue(customHeader, null);
											if (headerName == header.Name)
											{
												FieldInfo fieldValue = customHeader.GetType().GetField("_value", BindingFlags.Instance | BindingFlags.NonPublic);
												existingHeaderValue = (string)fieldValue.GetValue(customHeader);
												// The configured value is prepended, so configured
												// "a" and existing "b" give "a;b".
												fieldValue.SetValue(customHeader, header.Value + ";" + existingHeaderValue);
												break;
											}
										}
									}
									else
									{
										// IIS 7.0, IIS 7.5, IIS 8.0, IIS Express
										existingHeaderValue = application.Context.Response.Headers.Get(header.Name);
										if (!String.IsNullOrEmpty(existingHeaderValue))
										{
											// Set replaces the header, so the result is a single
											// header holding both values.
											application.Context.Response.Headers.Set(header.Name, header.Value + ";" + existingHeaderValue);
										}
									}

									// append second search for existing header value in the case when header value 
									// exists, but could not use set header value
									if (String.IsNullOrEmpty(existingHeaderValue))
									{
										application.Context.Response.AppendHeader(header.Name, header.Value);
									}
								}
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Implement mandatory Dispose for Interface implimentation IHTTPModule
		/// </summary>
		public void Dispose()
		{
		}

		/// <summary>
		/// You will need to implement the Init method which has a single parameter:
		/// context, which is of type HttpApplication.
		/// </summary>
		public void Init(HttpApplication context)
		{
			if (context != null)
			{
				// Hooked to PreSendRequestHeaders, not EndRequest, because headers can only be
				// changed before they are sent.
				context.PreSendRequestHeaders += new EventHandler(EndRequestHandler);
			}
		}
	}
}
