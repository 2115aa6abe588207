Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.SessionState
Imports System.Xml
Imports Aras.Server.Core
Imports Xunit

''' <summary>
''' The Visual Basic server methods, made by name as a Method item of type Internal makes them
''' (ApplyItemProxy.GetIMainInDomOutDom). There is no database here: the connection is described but
''' not opened, so a method's first query is refused by the data adapter.
''' </summary>
Public Class ServerMethodTests
    ''' <summary>
    ''' Builds a call context on a bare request with an in-process session attached, pointing at a
    ''' database that is described but not connected.
    ''' </summary>
    Private Shared Function NewCallContext() As CallContext
        Dim context As New HttpContext(New HttpRequest("", "http://127.0.0.1/Server/InnovatorServer.aspx", ""), New HttpResponse(New StringWriter()))
        ' A context built this way has no session of its own, so a session container is attached
        ' by hand.
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("s1", New SessionStateItemCollection(),
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        Dim callContext As New CallContext(context)
        callContext.DB.DatabaseName = "Test"
        callContext.DB.InnDatabase = New InnovatorSQLServerDatabase(XML.CreateNewXMLDocument("<DB-Connection id='Test' database='TestDb' server='127.0.0.1' uid='dbuser' pwd='dbpassword'/>").DocumentElement)
        Return callContext
    End Function

    Private Shared Function Run(ByVal callContext As CallContext, ByVal className As String, ByVal aml As String) As XmlDocument
        ' GetIMainInDomOutDom is non-public, so it is found through reflection with instance
        ' binding flags and invoked on the call context's ApplyItem with the class name.
        Dim create As MethodInfo = GetType(ApplyItemProxy).GetMethod("GetIMainInDomOutDom", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim method As Object = create.Invoke(callContext.ApplyItem, New Object() {className})
        ' Main is looked up through the interface's type name on the server assembly. Its
        ' arguments are the input DOM, the output DOM and a third value passed as Nothing.
        Dim main As MethodInfo = GetType(ApplyItemProxy).Assembly.GetType("Aras.Server.Core.IInternalMethod").GetMethod("Main")
        ' The output DOM starts as an Empty element, so a method that writes nothing leaves
        ' exactly that behind.
        Dim outDom As XmlDocument = XML.CreateNewXMLDocument("<Empty/>")
        Try
            main.Invoke(method, New Object() {XML.CreateNewXMLDocument(aml), outDom, Nothing})
        Catch e As TargetInvocationException
            Throw e.InnerException
        End Try
        Return outDom
    End Function

    <Fact>
    Public Sub CheckUserCountsTheEnabledUsersOnlyUnderANamedLicence()
        Dim callContext As CallContext = NewCallContext()
        Dim enable As String = "<Item type='User' action='add'><logon_enabled>1</logon_enabled></Item>"
        ' With no licence type set, adding an enabled user returns without a query, and the output
        ' stays Empty.
        Assert.Equal("<Empty />", Run(callContext, "CheckUser", enable).OuterXml)
        ' Application state outlives this test, so the licence type is removed in Finally to stop
        ' it affecting other tests.
        callContext.Application("lic_type") = "Named"
        Try
            ' Under a named licence a disabled user still passes without a query; only an enabled
            ' user reaches the query that the data adapter refuses.
            Assert.Equal("<Empty />", Run(callContext, "CheckUser", "<Item type='User' action='add'><logon_enabled>0</logon_enabled></Item>").OuterXml)
            Assert.Throws(Of InvalidOperationException)(Sub() Run(callContext, "CheckUser", enable))
        Finally
            callContext.Application.Remove("lic_type")
        End Try
    End Sub

    <Theory>
    <InlineData("AddSelfAccessForUser", "<Item type='User' id='242C2400EE9840BEBB9E7088AD2BA8EE' action='add_self_access'><permission_id>C400A05F14444BE8908B7026D42AD5B4</permission_id></Item>")>
    <InlineData("RunMassChange", "<Item type='Method' action='RunMassChange'><qry_template>&lt;Item type='Part' action='get' select='name'/&gt;</qry_template></Item>")>
    Public Sub AServerMethodRunsUpToItsFirstQuery(ByVal className As String, ByVal aml As String)
        ' Each case gets a new context, and the expected exception comes from the first query the
        ' method makes after reading its input.
        Assert.Throws(Of InvalidOperationException)(Sub() Run(NewCallContext(), className, aml))
    End Sub
End Class
