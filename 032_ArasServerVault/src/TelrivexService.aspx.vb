Imports System.Web.UI
Imports System.Xml
Imports System.Web
Imports System.Web.Caching
Imports System.Threading
Imports System.Security.Cryptography
Imports Aras.Server.Core


Public Class TelrivexService
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Parses the request body as XML and checks that the application initialised. It then runs the
    ''' transfer through a registered async task and writes either a fault or an Ok body.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim dom As XmlDocument = XmlUtils.CreateXmlDocument()
        ' Malformed XML throws here, before the Try, so this page writes no fault body for it.
        dom.Load(Request.InputStream)

        If Not StartInit() Then
            Dim fault As XmlDocument = XmlUtils.MakeFault("Failed to initialize the application: " + CType(Application("Fail Reason"), String), False)
            Dim faultText As String = fault.OuterXml
            Trace.Write(faultText)
            Response.Write(faultText)
            Response.End()
            Exit Sub
        End If

        Dim failed As Boolean = False
        Try
Dim processor As FileExchangeProcessor = New FileExchangeProcessor(Context, dom)

            Dim myTask As New PageAsyncTask( _
                        New BeginEventHandler(AddressOf processor.OnBegin), _
                        New EndEventHandler(AddressOf processor.OnEnd), _
                        New EndEventHandler(AddressOf processor.OnTimeout), _
                        Nothing, True)
            Page.RegisterAsyncTask(myTask)
            ' Blocks until the task's end or timeout handler has run, so TransferError is settled
            ' before it is read.
            Page.ExecuteRegisteredAsyncTasks()
            ' Rethrowing sends the transfer's exception into the Catch below, which answers it as
            ' a fault.
            If processor.TransferError IsNot Nothing Then Throw processor.TransferError

        Catch ex As Exception
            ' Response.End in the Catch aborts the thread, but Finally still runs. This flag keeps
            ' Finally from also writing the Ok body after the fault.
            failed = True
            Dim fault As XmlDocument = XmlUtils.MakeFault(ex.Message, True)
            Dim faultText As String = fault.OuterXml
            Trace.Write(faultText)
            Response.Write(faultText)
            Response.End()
        Finally
            If Not failed Then
            Dim outdoc As XmlDocument = XmlUtils.CreateXmlDocument()
            Dim outbody As XmlElement = XmlUtils.MakeBody(outdoc)
            Dim outresponse As XmlNode = outbody.AppendChild(outdoc.CreateElement("Response"))
            Dim outresult As XmlNode = outresponse.AppendChild(outdoc.CreateElement("Result"))
            ' On success the reply is a Response element holding a Result of "Ok", inside the body
            ' that MakeBody builds.
            outresult.InnerText = "Ok"
            Dim outText As String = outbody.OuterXml
            Trace.Write(outText)
            Response.Write(outText)
            Response.End()
            End If
        End Try
    End Sub

    Private Function StartInit() As Boolean
        Dim vault As New Aras.Server.Vault.VaultServer(Context)
        ' Init runs when the flag is missing, as on the first request, or True, as after a failed
        ' attempt. That retries init on every request until it succeeds, and the Application lock
        ' keeps concurrent attempts apart.
        If Context.Application("Init failed") Is Nothing OrElse CBool(Application("Init failed")) Then
            Application.Lock()
            vault.InitApplication()
            Application.UnLock()
        End If

        ' If the flag is still unset here, CBool of Nothing is False, so this reports success.
        Return Not CBool(Application("Init failed"))

    End Function
End Class
