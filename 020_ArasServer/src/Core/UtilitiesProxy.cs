/*
 * Exposes older Utilities entry points with ref parameters as thin wrappers that forward to
 * internal implementations in the base class.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Xml;
using Aras.Common;
using Aras.IOM;
using Aras.Server.Security;
using VB = Microsoft.VisualBasic;
using AddItemImplementationAdditionalInfo = Aras.Server.Core.AddItemProxy.AddItemImplementationAdditionalInfo;

namespace Aras.Server.Core
{
	public class UtilitiesProxy : Utilities
	{
		internal UtilitiesProxy(CallContext callContext) : base(callContext)
		{
		}

		[Obsolete("Please use CCO.XML.SetErrorMessage or throw appropriate exception instead.")]
		[SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "errorNumber")]
		[SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "errorActor")]
		public void SendErrorAndStop(ref string errorActor, long errorNumber, ref string errorMessage)
		{
			// errorActor and errorNumber are ignored; only errorMessage is passed on to
			// RollbackTransactionsAndThrowException, and no ref argument is written back.
			RollbackTransactionsAndThrowException(errorMessage);
		}

		[SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "errorNumber")]
		[SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "errorActor")]
		[SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "serverMessage")]
		[Obsolete("Throw exception or call SetErrorMessage instead.")]
		public void SendErrorAndStop(ref string errorActor, long errorNumber, ref string errorMessage,
			string serverMessage)
		{
			// serverMessage, like errorActor and errorNumber, is not used.
			RollbackTransactionsAndThrowException(errorMessage);
		}

		[Obsolete("Throw exception or call SetErrorMessage instead.")]
		public bool IsPropertyNameValid(ref string propertyName)
		{
			// The ref argument is only read, never reassigned.
			return IsPropertyNameValidInternal(propertyName);
		}

		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.")]
		[SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
		public string SetPropertyStyle(ref string css, ref string propName, ref string styleName,
			ref string styleVal)
		{
			// css is the only ref argument written back; the same string is also returned, so
			// callers can use either.
			css = SetPropertyStyleInternal(css, propName, styleName, styleVal);
			return css;
		}
		
		[Obsolete("Obsolete since 9.3 SP6. Do not use in core.")]
		public void RebuildView(ref XmlDocument inDom, ref XmlDocument outDom)
		{
			// Both documents are passed on as they are; neither ref argument is reassigned here.
			RebuildViewInternal(inDom, outDom);
		}
	}
}
