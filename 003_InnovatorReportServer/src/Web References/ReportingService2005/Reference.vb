'------------------------------------------------------------------------------
' Client proxy for the reporting service's ReportExecution2005.asmx (SOAP 1.1, document/literal),
' in the form of a generated web reference: the three operations that Render.aspx calls
' (LoadReport, SetExecutionParameters, Render), the execution header that carries the loaded
' report from one call to the next, and the types they exchange. The default address is the
' ReportExecutionService setting of My.Settings; Render.aspx sets Url from its configuration.
'------------------------------------------------------------------------------

Namespace Microsoft.ReportingService2005

    <System.Diagnostics.DebuggerStepThroughAttribute(),
     System.ComponentModel.DesignerCategoryAttribute("code"),
     System.Web.Services.WebServiceBindingAttribute(Name:="ReportExecutionServiceSoap", [Namespace]:=ReportExecutionService.ServiceNamespace)>
    Partial Public Class ReportExecutionService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' This namespace is shared by the binding, every SOAP action, the request and response
        ''' wrappers and every serialized type, so changing it changes all of them together.
        ''' </summary>
        Friend Const ServiceNamespace As String = "http://schemas.microsoft.com/sqlserver/2005/06/30/reporting/reportingservices"

        ''' <summary>Set by LoadReport's answer and sent with the later calls.</summary>
        Public ExecutionHeaderValue As ExecutionHeader

        Public Sub New()
            MyBase.New()
            ' Invoke posts to whatever Url holds at call time, so a caller that assigns Url after
            ' construction overrides this default.
            Me.Url = Global.InnovatorReportServer.My.MySettings.Default.InnovatorReportServer_Microsoft_ReportExecution2005_ReportExecutionService
        End Sub

        ''' <summary>
        ''' Direction Out means the header is only read from the LoadReport response into
        ''' ExecutionHeaderValue, not sent. LoadReport must therefore run before
        ''' SetExecutionParameters and Render.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExecutionHeaderValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.Out),
         System.Web.Services.Protocols.SoapDocumentMethodAttribute(ServiceNamespace & "/LoadReport", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function LoadReport(ByVal Report As String, ByVal HistoryID As String) As <System.Xml.Serialization.XmlElementAttribute("executionInfo")> ExecutionInfo
            ' Invoke returns the unwrapped response values in order, and slot 0 holds the
            ' executionInfo return element.
            Dim results() As Object = Me.Invoke("LoadReport", New Object() {Report, HistoryID})
            Return CType(results(0), ExecutionInfo)
        End Function

        ''' <summary>
        ''' With the default In direction, the ExecutionHeaderValue that LoadReport filled is sent
        ''' with this request. That ties these parameters to the report already loaded.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExecutionHeaderValue"),
         System.Web.Services.Protocols.SoapDocumentMethodAttribute(ServiceNamespace & "/SetExecutionParameters", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function SetExecutionParameters(ByVal Parameters() As ParameterValue, ByVal ParameterLanguage As String) As <System.Xml.Serialization.XmlElementAttribute("executionInfo")> ExecutionInfo
            Dim results() As Object = Me.Invoke("SetExecutionParameters", New Object() {Parameters, ParameterLanguage})
            Return CType(results(0), ExecutionInfo)
        End Function

        ''' <summary>
        ''' Sends the same execution header as SetExecutionParameters, so the render uses the report
        ''' and parameters of that execution.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("ExecutionHeaderValue"),
         System.Web.Services.Protocols.SoapDocumentMethodAttribute(ServiceNamespace & "/Render", RequestNamespace:=ServiceNamespace, ResponseNamespace:=ServiceNamespace, Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function Render(ByVal Format As String, ByVal DeviceInfo As String, <System.Runtime.InteropServices.Out()> ByRef Extension As String, <System.Runtime.InteropServices.Out()> ByRef MimeType As String, <System.Runtime.InteropServices.Out()> ByRef Encoding As String, <System.Runtime.InteropServices.Out()> ByRef Warnings() As Warning, <System.Runtime.InteropServices.Out()> ByRef StreamIds() As String) As <System.Xml.Serialization.XmlElementAttribute("Result", DataType:="base64Binary")> Byte()
            ' Only Format and DeviceInfo go into the request; the ByRef arguments are out-only and
            ' are filled from the response below.
            Dim results() As Object = Me.Invoke("Render", New Object() {Format, DeviceInfo})
            ' Slot 0 is the Result bytes, and slots 1 to 5 follow the order of the out parameters
            ' in the signature. Reordering those parameters without changing these indices would
            ' swap values.
            Extension = CType(results(1), String)
            MimeType = CType(results(2), String)
            Encoding = CType(results(3), String)
            Warnings = CType(results(4), Warning())
            StreamIds = CType(results(5), String())
            ' The base64Binary Result element arrives already decoded into bytes by the XML
            ' serializer.
            Return CType(results(0), Byte())
        End Function
    End Class

    <System.SerializableAttribute(),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:=ReportExecutionService.ServiceNamespace),
     System.Xml.Serialization.XmlRootAttribute([Namespace]:=ReportExecutionService.ServiceNamespace, IsNullable:=False)>
    Partial Public Class ExecutionHeader
        Inherits System.Web.Services.Protocols.SoapHeader

        ''' <summary>
        ''' The execution id is the header's only content, and it is what links the three calls to
        ''' one loaded report.
        ''' </summary>
        Public ExecutionID As String
    End Class

    <System.SerializableAttribute(),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:=ReportExecutionService.ServiceNamespace)>
    Partial Public Class ExecutionInfo
        ''' <summary>
        ''' Only these two elements are mapped; the XML serializer ignores any other elements in the
        ''' answer.
        ''' </summary>
        Public ExecutionID As String
        Public ReportPath As String
    End Class

    <System.SerializableAttribute(),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:=ReportExecutionService.ServiceNamespace)>
    Partial Public Class ParameterValue
        ''' <summary>
        ''' Both Name and Value are strings, so the caller formats every parameter value as text
        ''' before sending it.
        ''' </summary>
        Public Name As String
        Public Value As String
    End Class

    <System.SerializableAttribute(),
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:=ReportExecutionService.ServiceNamespace)>
    Partial Public Class Warning
        ''' <summary>
        ''' These fields are filled from each warning element that Render returns through its
        ''' Warnings output.
        ''' </summary>
        Public Code As String
        Public Severity As String
        Public Message As String
    End Class

End Namespace
