''' <summary>
''' Declare the callback signatures raised when asynchronous file-download-token web service calls
''' finish; each handler receives the sender and an event-args object holding that call's outcome.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub GetFileDownloadTokenCompletedEventHandler(ByVal sender As Object, ByVal e As GetFileDownloadTokenCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub GetFilesDownloadTokensCompletedEventHandler(ByVal sender As Object, ByVal e As GetFilesDownloadTokensCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub ValidateFileDownloadTokenAndPromoteCompletedEventHandler(ByVal sender As Object, ByVal e As ValidateFileDownloadTokenAndPromoteCompletedEventArgs)

''' <summary>
''' Takes the base AsyncCompletedEventArgs, so handlers get only the error, the cancellation flag
''' and the user state, with no result value.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")> _
Public Delegate Sub ValidateFileDownloadTokenCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
