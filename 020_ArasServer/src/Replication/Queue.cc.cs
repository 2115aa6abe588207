#define CODE_ANALYSIS

namespace Aras.Server.Replication
{
	#pragma warning disable 612, 618
	using System;
	using System.Collections.Generic;
	using System.Collections;
	using System.Diagnostics;
	using System.Web.Hosting;
	using System.Runtime.Remoting.Messaging;
	using System.Xml;
	using System.Xml.XPath;

	using Aras.Server.Core;


	/// <summary>
	///     This class is a compatibility stub for event/queue logging, where derived
	///     code could change the way the queue is processed.
	///     
	///     It is no longer used in the product.
	/// </summary>
	public sealed class Queue
	{
		/// <summary>
		/// Only static members are used, so no instances are created.
		/// </summary>
		private Queue()
		{
		}

		[System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
		public static void Process(XmlDocument inDom, ref XmlDocument outDom)
		{
			// A null output document is replaced with a new one, and the caller receives it
			// through the ref parameter.
			if (outDom == null) {
				outDom = XML.CreateNewXMLDocument();
			}
			QueueProcessingCycle.Process(inDom, outDom, true);
		}
	}

}
