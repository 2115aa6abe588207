/*
 * Nine interfaces declare the hooks a server method implements for workflow events. Their names
 * match the nine members of the WorkflowEvent enum. Each one declares a single void FNCMethod that
 * takes the same four parameters: a server connection, an input XmlDocument, event data and an
 * output XmlDocument. Only the type of eventData differs, and each interface uses its own
 * EventArgs class. Because the method returns nothing, its output has to travel through its
 * arguments, such as outDom.
 */
namespace Aras.Workflow {
    /// <summary>
    /// eventData is typed as OnActivateEventArgs; apart from the event-args class, the other eight
    /// interfaces have the same shape.
    /// </summary>
    public interface IOnActivateServerMethod {
        /// <summary>
        /// This suppresses only the CA1709 code-analysis casing rule for the "FNC" token in the
        /// method name, and it has no effect at run time.
        /// </summary>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming","CA1709:IdentifiersShouldBeCasedCorrectly", MessageId="FNC")]
        void FNCMethod(Aras.IOM.IServerConnection innovatorObjectArg, System.Xml.XmlDocument inDom, OnActivateEventArgs eventData, System.Xml.XmlDocument outDom);
    }
	
	public interface IOnAssignServerMethod {
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming","CA1709:IdentifiersShouldBeCasedCorrectly", MessageId="FNC")]
		void FNCMethod(Aras.IOM.IServerConnection innovatorObjectArg, System.Xml.XmlDocument inDom, OnAssignEventArgs eventData, System.Xml.XmlDocument outDom);
	}
	
	public interface IOnCloseServerMethod {
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming","CA1709:IdentifiersShouldBeCasedCorrectly", MessageId="FNC")]
		void FNCMethod(Aras.IOM.IServerConnection innovatorObjectArg, System.Xml.XmlDocument inDom, OnCloseEventArgs eventData, System.Xml.XmlDocument outDom);
	}
	
	public interface IOnDelegateServerMethod {
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming","CA1709:IdentifiersShouldBeCasedCorrectly", MessageId="FNC")]
		void FNCMethod(Aras.IOM.IServerConnection innovatorObjectArg, System.Xml.XmlDocument inDom, OnDelegateEventArgs eventData, System.Xml.XmlDocument outDom);
	}
	
	public interface IOnDueServerMethod {
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming","CA1709:IdentifiersShouldBeCasedCorrectly", MessageId="FNC")]
		void FNCMethod(Aras.IOM.IServerConnection innovatorObjectArg, System.Xml.XmlDocument inDom, OnDueEventArgs eventData, System.Xml.XmlDocument outDom);
	}
	
	public interface IOnEscalateServerMethod {
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming","CA1709:IdentifiersShouldBeCasedCorrectly", MessageId="FNC")]
		void FNCMethod(Aras.IOM.IServerConnection innovatorObjectArg, System.Xml.XmlDocument inDom, OnEscalateEventArgs eventData, System.Xml.XmlDocument outDom);
	}
	
	public interface IOnRefuseServerMethod {
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming","CA1709:IdentifiersShouldBeCasedCorrectly", MessageId="FNC")]
		void FNCMethod(Aras.IOM.IServerConnection innovatorObjectArg, System.Xml.XmlDocument inDom, OnRefuseEventArgs eventData, System.Xml.XmlDocument outDom);
	}
	
	public interface IOnRemindServerMethod {
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming","CA1709:IdentifiersShouldBeCasedCorrectly", MessageId="FNC")]
		void FNCMethod(Aras.IOM.IServerConnection innovatorObjectArg, System.Xml.XmlDocument inDom, OnRemindEventArgs eventData, System.Xml.XmlDocument outDom);
	}
	
	public interface IOnVoteServerMethod {
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming","CA1709:IdentifiersShouldBeCasedCorrectly", MessageId="FNC")]
		void FNCMethod(Aras.IOM.IServerConnection innovatorObjectArg, System.Xml.XmlDocument inDom, OnVoteEventArgs eventData, System.Xml.XmlDocument outDom);
	}
}
