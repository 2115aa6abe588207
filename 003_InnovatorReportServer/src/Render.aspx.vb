Imports System.Xml
Imports System.Globalization
Imports System.Net
Imports Aras.Server.Core
Imports Aras.Web.Configuration
Imports Aras.Net
Imports System.Web.Services.Protocols

''' <summary>
''' Web page that renders a Reporting Services report. Page_Load checks the session, builds the
''' report path and device settings from the query string and configuration, calls
''' ReportExecutionService, and streams the rendered bytes back. ReturnError turns the caught SOAP,
''' web and invalid-operation errors into an XML response message.
''' </summary>
Public Class Render
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    Private _designerPlaceholderDeclaration As System.Object

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Shared Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Nothing is rendered until the session check, the server URL check and the presence of
    ''' irs:Report all pass. The CallContext stays open for the whole method, so the Catch blocks
    ''' can still hand it to ReturnError.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A negative expiry marks the response as already expired, so browsers should fetch each
        ' render fresh rather than reuse a cached file.
        Response.Expires = -1
        Using cco As New CallContext(Context)
            Try
                ' A request without the "arasSESSID" session value fails here and gets the XML
                ' error reply from ReturnError.
                If Session("arasSESSID") Is Nothing Then
                    Throw New InvalidOperationException("Invalid Session parameter. Access Denied!")
                End If
                Dim rsConfig As ReportServerConfig = ReportServerConfig.GetServerConfig()
                Using rs As New Microsoft.ReportingService2005.ReportExecutionService()
                    ' The service authenticates with the user, password and domain read by
                    ' ReportServerConfig.ParseXmlConfig. The password may already have been
                    ' decoded there.
                    rs.Credentials = New NetworkCredential(rsConfig.User, rsConfig.Password, rsConfig.Domain)
                    Dim sServUrl As String = rsConfig.ReportServer
                    ' ReportServer stays Nothing when the configuration has no ReportingServices
                    ' node, because ParseXmlConfig returns before assigning it.
                    If sServUrl Is Nothing Then
                        Throw New InvalidOperationException("Report server is not configured.")
                    End If
                    ' The trailing slash lets the endpoint name be appended directly, whether or
                    ' not the configured URL already ends with "/".
                    If Not sServUrl.EndsWith("/", StringComparison.Ordinal) Then
                        sServUrl += "/"
                    End If
                    rs.Url = sServUrl & "ReportExecution2005.asmx"

                    Dim reportPath As String = Request.QueryString("irs:Folder")
                    ' With no irs:Folder in the query, the folder comes from the "Report Server
                    ' Folder" variable in the session's database. If that variable is blank, the
                    ' database name itself is used.
                    If reportPath Is Nothing Then
                        Dim sDB As String = cco.Context.Session("DatabaseName")
                        cco.DB.InitGlobalDBVariables(sDB)
                        Try
                            reportPath = cco.Utilities.GetVarValue("Report Server Folder", "")
                            If reportPath.Trim.Length = 0 Then
                                reportPath = sDB
                            End If
                        Finally
                            ' The connections opened by InitGlobalDBVariables are closed in
                            ' Finally, so a failing lookup does not leave them open.
                            cco.DB.CloseDBConnections()
                        End Try
                    End If
                    ' The folder is normalised to start and end with "/". For example, irs:Folder
                    ' "Sales" becomes "/Sales/", and irs:Report "Q1" then gives "/Sales/Q1".
                    If reportPath IsNot Nothing Then
                        If Not reportPath.StartsWith("/", StringComparison.Ordinal) Then
                            reportPath = "/" + reportPath
                        End If
                        If Not reportPath.EndsWith("/", StringComparison.Ordinal) Then
                            reportPath = reportPath + "/"
                        End If
                    End If

                    Dim reportPathName As String
                    Dim reportFileName As String = Request.QueryString("irs:Report")
                    ' Without irs:Report the method returns after writing nothing, so the client
                    ' gets an empty response.
                    If reportFileName Is Nothing Then
                        Return
                    End If
                    reportPathName = reportPath + reportFileName

                    Dim sFormat As String = Request.QueryString("rs:Format")
                    ' PDF is the default export format. Any other rs:Format value goes to Render
                    ' unchanged.
                    If (sFormat Is Nothing) Then
                        sFormat = "PDF"
                    End If

                    ' With no rc: options in the query, the resulting XML is <DeviceInfo>
                    ' containing Parameters True, Area Report, Toolbar True and Zoom True.
                    Dim deviceInfo As XmlDocument = WindowsAuthenticationHelper.CreateXmlDocument()
                    deviceInfo.LoadXml("<DeviceInfo/>")
                    Dim sParametrName As String = "rc:Parameters"
                    Dim sParametrValue As String = Request.QueryString(sParametrName)
                    If (sParametrValue Is Nothing) Then
                        sParametrValue = "True"
                    End If
                    Dim newNode As XmlElement = deviceInfo.CreateElement("Parameters")
                    newNode.InnerText = sParametrValue
                    ' FirstChild is the DeviceInfo root element, because the loaded XML contains
                    ' only that element.
                    deviceInfo.FirstChild.AppendChild(newNode)


                    sParametrName = "rc:Area"
                    sParametrValue = Request.QueryString(sParametrName)
                    If (sParametrValue Is Nothing) Then
                        sParametrValue = "Report"
                    End If
                    newNode = deviceInfo.CreateElement("Area")
                    newNode.InnerText = sParametrValue
                    deviceInfo.FirstChild.AppendChild(newNode)

                    sParametrName = "rc:Toolbar"
                    sParametrValue = Request.QueryString(sParametrName)
                    If (sParametrValue Is Nothing) Then
                        sParametrValue = "True"
                    End If
                    newNode = deviceInfo.CreateElement("Toolbar")
                    newNode.InnerText = sParametrValue
                    deviceInfo.FirstChild.AppendChild(newNode)

                    sParametrName = "rc:Zoom"
                    sParametrValue = Request.QueryString(sParametrName)
                    If (sParametrValue Is Nothing) Then
                        sParametrValue = "True"
                    End If
                    newNode = deviceInfo.CreateElement("Zoom")
                    newNode.InnerText = sParametrValue
                    deviceInfo.FirstChild.AppendChild(newNode)

                    Dim parameters As Microsoft.ReportingService2005.ParameterValue()
                    parameters = PackNamedParameters()
                    Dim encoding As String = ""
                    Dim warnings() As Microsoft.ReportingService2005.Warning = New Microsoft.ReportingService2005.Warning() {}
                    Dim streamIds As String() = New String() {}
                    Dim extension As String = ""

                    ' LoadReport starts the execution that both SetExecutionParameters and Render
                    ' then act on, so these three calls must stay in this order.
                    rs.LoadReport(reportPathName, Nothing)

                    ' Parameter values from the query string are interpreted with the "en-us"
                    ' culture, whatever the culture of the request.
                    rs.SetExecutionParameters(parameters, "en-us")

                    ' Render fills encoding with the MIME type of the output, and that value
                    ' becomes the response content type below.
                    Dim result() As Byte = rs.Render(sFormat, deviceInfo.OuterXml, extension, encoding, Nothing, warnings, streamIds)
                    Response.ClearContent()
                    ' The comparison is ordinal and case-sensitive, so only exactly "MHTML" gets
                    ' message/rfc822. Any other spelling falls back to the MIME type returned by
                    ' Render.
                    If (String.Equals(sFormat, "MHTML")) Then
                        Response.ContentType = "message/rfc822"
                    Else
                        Response.ContentType = encoding
                    End If
                    Response.AppendHeader("Content-Length", result.Length.ToString(System.Globalization.CultureInfo.InvariantCulture))
                    Response.BinaryWrite(result)
                    ' Response.End stops page processing after the bytes are written, so nothing
                    ' else is appended to the file.
                    Response.End()
                End Using
            Catch soapEx As SoapException
                ReturnError(cco, soapEx)
                Return
            Catch webEx As WebException
                ReturnError(cco, webEx)
                Return
            Catch e1 As InvalidOperationException
                ReturnError(cco, e1)
                Return
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The message is written to the debug log and also returned to the caller inside the XML built
    ''' by MakeResponseMessage. Response.End then keeps any other output out of that reply.
    ''' </summary>
    Private Sub ReturnError(ByVal cco As CallContext, ByVal ex As Exception)
        cco.Utilities.WriteDebug("ReportServer", ex.Message)
        Dim resultDoc As XmlDocument = WindowsAuthenticationHelper.CreateXmlDocument()
        cco.Utilities.MakeResponseMessage(resultDoc, ex.Message)
        Response.Write(resultDoc.OuterXml)
        Response.End()
    End Sub

    'Collects the non-empty "np:" query string values as report parameters.
    Private Function PackNamedParameters() As Microsoft.ReportingService2005.ParameterValue()

        ' An ArrayList is used because the number of matching keys is only known after the loop.
        Dim paramList As System.Collections.ArrayList = New ArrayList

        For Each key As String In Request.QueryString.AllKeys
            If key.StartsWith("np:", StringComparison.Ordinal) Then
                Dim parameter As New Microsoft.ReportingService2005.ParameterValue
                ' The three-character "np:" prefix is stripped, so "np:Year=2020" becomes a
                ' parameter named Year with value 2020.
                parameter.Name = key.Substring(3, key.Length - 3)
                parameter.Value = Request.QueryString(key)
                ' Keys with empty values are dropped, leaving the report to use its own defaults
                ' for those parameters.
                If (parameter.Value <> "") Then
                    paramList.Add(parameter)
                End If
            End If
        Next

        ' With no matches, the upper bound is -1, which gives an empty array rather than Nothing.
        Dim parametersArray(paramList.Count - 1) As Microsoft.ReportingService2005.ParameterValue
        paramList.CopyTo(parametersArray)
        PackNamedParameters = parametersArray
    End Function

End Class

''' <summary>
''' Server configuration that adds Reporting Services settings (server URL, user, password, domain)
''' to the base Innovator configuration. A cached instance is obtained through GetServerConfig.
''' </summary>
Friend Class ReportServerConfig
    Inherits InnovatorServerConfig

    Friend ReadOnly Property ReportServer() As String
        Get
            Return _reportServerVar
        End Get
    End Property
    Private _reportServerVar As String
    Friend ReadOnly Property User() As String
        Get
            Return _userVar
        End Get
    End Property
    Private _userVar As String
    Friend ReadOnly Property Password() As String
        Get
            Return _passwordVar
        End Get
    End Property
    Private _passwordVar As String
    Friend ReadOnly Property Domain() As String
        Get
            Return _domainVar
        End Get
    End Property
    Private _domainVar As String

    ''' <summary>
    ''' The constructor is private, so instances come only from CreateNewInstance, the factory
    ''' passed to the base GetServerConfig.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    Friend Shared Shadows Function GetServerConfig() As ReportServerConfig
        ' A fixed cache key and a factory delegate are passed to ServerConfig.GetServerConfig. The
        ' returned ServerConfig is cast back to this class.
        Return CType(ServerConfig.GetServerConfig("Aras.Server.Core.ReportServerConfig#CachedServerConfig", New ServerConfig.CreateNewInstanceRT(AddressOf CreateNewInstance)), ReportServerConfig)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Takes the schema type from the <see cref="ServerConfig.GetServerConfig"/> call
    ''' and does additional processing to the child class.
    ''' </summary>
    ''' <param name="xmlConfig">The server configuration XML document.</param>
    ''' <remarks>Reads the reporting services settings after the base configuration
    ''' has been processed.</remarks>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub ParseXmlConfig(ByVal xmlConfig As System.Xml.XmlDocument)
        MyBase.ParseXmlConfig(xmlConfig)
        If (xmlConfig Is Nothing) Then
            Throw New ArgumentNullException("xmlConfig")
        End If

        Dim ndReportServerConfig As XmlNode = xmlConfig.SelectSingleNode("/Innovator/ReportingServices")
        ' Without a ReportingServices node, all four settings stay Nothing, and Render.Page_Load
        ' then reports that the server is not configured.
        If (ndReportServerConfig Is Nothing) Then
            Return
        End If
        _reportServerVar = GetNodeValue(ndReportServerConfig, "ReportServer")
        _userVar = GetNodeValue(ndReportServerConfig, "User")
        _passwordVar = GetNodeValue(ndReportServerConfig, "Password")
        _domainVar = GetNodeValue(ndReportServerConfig, "Domain")
        ' GetNodeValue returns an empty string for a missing element, so Password is never Nothing
        ' here. A value with the "###1#" prefix has the prefix removed and the remainder decoded
        ' by VignereXor.
        If _passwordVar.StartsWith("###1#", StringComparison.Ordinal) Then
            _passwordVar = _passwordVar.Substring("###1#".Length)
            _passwordVar = VignereXor(_passwordVar, "/Envelope/Body/Result/Item", False)
        End If
    End Sub

    Private Shared Function CreateNewInstance(ByVal parameters() As Object) As ServerConfig
        Return New ReportServerConfig()
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' XORs the characters of str with the characters of pass
    ''' </summary>
    ''' <param name="str">The string to be converted</param>
    ''' <param name="flag">TRUE = encrypt to colon-separated values, FALSE = decrypt</param>
    ''' <remarks>Each character is combined with the character of pass at the
    ''' current position, wrapping around pass.</remarks>
    ''' -----------------------------------------------------------------------------
    Private Shared Function VignereXor(ByVal str As String, ByVal pass As String, ByVal flag As Boolean) As String
        Dim lc1 As String = ""
        Dim tmpCh As Integer
        Dim tmpChA() As String
        Dim passPo As Integer = 0
        ' The encode branch joins the XOR results with ":". For example, "A" (65) with key "B"
        ' (66) gives 65 Xor 66 = 3, so the output is "3".
        If flag Then 'This is the code that encrypts the string into colon-separated unicode values
            For tmpCh = 1 To Len(str)
                If lc1 <> "" Then lc1 = lc1 + ":"
                lc1 = lc1 & (AscW(Mid(str, tmpCh, 1)) Xor AscW(Mid(pass, passPo + 1, 1)))
                ' The key position wraps with Mod, so the key repeats across strings longer than
                ' the key.
                passPo = (passPo + 1) Mod Len(pass)
            Next
        Else  'now we will convert the unicode values back and xor them with our password
            ' The decode branch reverses the encoding, for example "3" Xor 66 = 65 gives back "A".
            ' Each colon-separated field must be an integer, or CInt throws.
            tmpChA = Split(str, ":")
            For tmpCh = 0 To UBound(tmpChA)
                lc1 = lc1 + ChrW(CInt(tmpChA(tmpCh)) Xor AscW(Mid(pass, passPo + 1, 1)))
                passPo = (passPo + 1) Mod Len(pass)
            Next
        End If

        Return lc1
    End Function

    ''' <summary>
    ''' The child is looked up by relative XPath under parentNode. A missing child yields "" instead
    ''' of Nothing.
    ''' </summary>
    Private Shared Function GetNodeValue(ByVal parentNode As XmlNode, ByVal childNodeName As String) As String
        Dim childNode As XmlNode = parentNode.SelectSingleNode(childNodeName)
        If (childNode Is Nothing) Then
            Return ""
        End If
        Return childNode.InnerText
    End Function


End Class
