' Turns stored server-method source into a compiled .NET type and runs it against request and
' response XML documents. CompileMethod wraps the source in a template chosen from the method
' config XML. It fills in package, class, interface and event-args names derived from the method's
' checksum and the event type, then compiles with the CodeDom provider for the method's language.
' Compiled assemblies and the parsed config live in the ASP.NET runtime cache, each entry tied by
' a file dependency to the config file so editing that file evicts them. DoEval compiles through
' that cache and then RunMethod calls the class through the interface for the same event type,
' while DoCompile and GetBestCompilationResults try every event type uncached to find the cleanest
' compilation.
Imports System.CodeDom.Compiler
Imports System.Configuration
Imports System.Xml
Imports System.Reflection
Imports System.Diagnostics.CodeAnalysis
Imports Aras.Workflow

Namespace Aras.Iome
''' <summary>
''' Holds one call context and one server connection built from it; every method run by this
''' instance receives that same connection.
''' </summary>
Public Class Evaluator
    ''' <summary>
    ''' Supplies the method cache, the session used to read operating parameters, the database name
    ''' and new ids.
    ''' </summary>
    Private ReadOnly _cco As Aras.Server.Core.CallContext
    Private ReadOnly _innovatorServerConnection As Aras.IOM.IServerConnection = Nothing

    ''' <summary>
    ''' Resolves a path against the application base directory; Path.Combine returns the second
    ''' argument when it is rooted, so an absolute path comes back unchanged, while "bin" becomes
    ''' the bin folder under the base directory.
    ''' </summary>
    Private Shared Function MapPath(ByVal path As String) As String
        Return System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, path)
    End Function

    ''' <summary>
    ''' The call context must be usable here, since the connection is built from it immediately.
    ''' </summary>
    Public Sub New(ByVal callContext As Aras.Server.Core.CallContext)
        _cco = callContext
        ' Created once per instance and wrapping the same call context, so all compiled methods
        ' run by this Evaluator share it.
        _innovatorServerConnection = New Aras.Server.Core.IOMConnection(callContext)
    End Sub

    ''' <summary>
    ''' This is the connection RunMethod hands to the compiled code as its first argument.
    ''' </summary>
    Friend ReadOnly Property IomConnection() As Aras.IOM.IServerConnection
        Get
            Return _innovatorServerConnection
        End Get
    End Property

    ''' <summary>
    ''' Uses the assembly cache and passes no error list, so compile errors surface as an
    ''' ApplicationException before anything runs. The same eventType must reach both calls, because
    ''' the generated class implements only the interface chosen for that event.
    ''' </summary>
    Friend Sub DoEval(ByVal method As Aras.Server.Core.CacheMethodInfo, ByVal inDom As XmlDocument, ByVal outDom As XmlDocument, ByVal eventType As Aras.Server.Core.EventSpecificData, ByVal eventData As Object)
        Dim classType As System.Type = CompileMethod(method, eventType, True)
        RunMethod(classType, inDom, outDom, eventType, eventData)
    End Sub

    ''' <summary>
    ''' Compiles a cached method for checking rather than running. The best result over all event
    ''' types is kept, its warnings are collected and then dropped, and any remaining errors are
    ''' joined one per line into a single ApplicationException.
    ''' </summary>
    Public Function DoCompile(ByVal methodId As String) As System.Type
        Dim method As Aras.Server.Core.CacheMethodInfo
        method = _cco.Cache.GetMethodInfoFromCache(methodId)

        Dim errors As New List(Of String)

        Dim bestEffortWarnings As New List(Of String)
        Dim bestEffortResults As System.Type = GetBestCompilationResults(method, errors, bestEffortWarnings)

        ' These are the best attempt's errors only. When warnings are treated as errors they
        ' include warnings, and when temporary files existed the first entry is the "Details in"
        ' line.
        If 0 < errors.Count Then

            Dim sb As New System.Text.StringBuilder

            For Each s As String In errors
                sb.Append(s)
                sb.AppendLine()
            Next

            Throw New ApplicationException(sb.ToString())

        End If

        ' Reached only with no errors, so this is the type from a successful compilation, or
        ' Nothing if the generated assembly lacks the expected class name.
        Return bestEffortResults

    End Function

    ''' <summary>
    ''' Overload without error or warning lists, so compile errors are thrown instead of collected
    ''' and warnings are not reported.
    ''' </summary>
    Private Function CompileMethod(ByVal method As Aras.Server.Core.CacheMethodInfo, ByVal eventType As Aras.Server.Core.EventSpecificData, ByVal useCache As Boolean) As System.Type
        Return CompileMethod(method, eventType, useCache, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Compiles the method for each event type, caching the parameters and warnings of the best (ie fewest errors/warnings)
    ''' </summary>
    ''' <param name="method">The method to be compiled.</param>
    ''' <param name="errors">List to load with the parameters to pass to the error message</param>
    ''' <param name="warnings">List to load with the parameters to pass to the warning message</param>
    ''' <returns>The assembly type</returns>
    ''' <remarks>All these compilations happen without the cache.</remarks>
    Friend Function GetBestCompilationResults(ByVal method As Aras.Server.Core.CacheMethodInfo, ByVal errors As List(Of String), ByVal warnings As List(Of String)) As System.Type
        ' The lists start as Nothing and the counts at Integer.MaxValue, so the first compilation
        ' is always taken as the best so far.
        Dim bestEffortResults As System.Type = Nothing
        Dim bestEffortErrors As List(Of String) = Nothing
        Dim bestEffortWarnings As List(Of String) = Nothing

        Dim fewestErrors As Integer = Integer.MaxValue
        Dim fewestWarnings As Integer = Integer.MaxValue

        ' Enum.GetValues yields members in ascending order of their underlying values, and a tie
        ' never replaces the current best, so the earlier event type wins ties.
        For Each eventType As Server.Core.EventSpecificData In [Enum].GetValues(GetType(Server.Core.EventSpecificData))
            Dim newErrors As New List(Of String)
            Dim newWarnings As New List(Of String)
            Dim compiledAssembly As System.Type

            ' With useCache False each variant is compiled fresh and nothing is stored. A failing
            ' variant returns Nothing with its messages in newErrors, and newWarnings is filled
            ' only when the variant has no errors.
            compiledAssembly = CompileMethod(method, eventType, False, newErrors, newWarnings)

            'Is this method better?
            If (newErrors.Count < fewestErrors OrElse (newErrors.Count = fewestErrors AndAlso newWarnings.Count < fewestWarnings)) Then
                fewestErrors = newErrors.Count
                fewestWarnings = newWarnings.Count

                bestEffortErrors = newErrors
                bestEffortWarnings = newWarnings
                bestEffortResults = compiledAssembly
            End If

            'Is there already an error free method?
            If ((0 = fewestErrors) AndAlso (0 = fewestWarnings)) Then Exit For

            'Already have an error free compilation
            If ((0 = fewestErrors)) Then Exit For
        Next

        ' Only the winning attempt's messages are appended, and the caller's lists are not cleared
        ' first.
        If bestEffortErrors IsNot Nothing Then errors.AddRange(bestEffortErrors)
        If bestEffortWarnings IsNot Nothing Then warnings.AddRange(bestEffortWarnings)

        Return bestEffortResults
    End Function


    ''' <summary>
    ''' Compiles the specified methods for the specified event type
    ''' </summary>
    ''' <param name="method">The method to be compiled</param>
    ''' <param name="eventType">The event type</param>
    ''' <returns>The assembly type</returns>
    ''' <remarks>A list of errors must be supplied or the errors will be
    '''  embedded in the exception message. Similarly, an empty list of
    '''  warnings must be supplied if warnings are to be returned.</remarks>
    <SuppressMessage("Microsoft.Reliability", "CA2001:AvoidCallingProblematicMethods", MessageId:="System.Reflection.Assembly.LoadFrom")>
    Friend Function CompileMethod(ByVal method As Aras.Server.Core.CacheMethodInfo, ByVal eventType As Aras.Server.Core.EventSpecificData, ByVal useCache As Boolean, _
                    ByVal errors As List(Of String), ByVal warnings As List(Of String)) As System.Type
        ' The prefix keeps assembly entries apart from other keys in the shared runtime cache,
        ' such as METHOD_CONFIG.
        Const AssemblyPrefix As String = "ASSEMBLY" & "#"
        Dim ASSCACHENAME As String           ' method's in-memory cache assembly name

        Dim fncname As String
        Dim interfacename As String
        ' The method type plays three roles: the dialect looked up in the config, the language
        ' name given to CodeDom, and part of the cache key.
        Dim datatype As String = method.MethodType
        Dim fullsource As String = method.MethodCode
        ' The checksum names the generated package and class, so a different checksum yields new
        ' names and a new cache key.
        Dim chksum As String = method.CheckSum

        ' Makes the checksum usable inside identifiers. Example: "ab+c/d==" becomes
        ' "ab_Pc_Sd_E_E", giving package PKG_ab_Pc_Sd_E_E and class CLS_ab_Pc_Sd_E_E.
        chksum = chksum.Replace("=", "_E").Replace("+", "_P").Replace("/", "_S")

        Dim pkgname As String = "PKG_" & chksum
        Dim clsname As String = "CLS_" & chksum
        ' This qualified name is looked up in the compiled assembly at the end, so the template
        ' must declare exactly this package and class.
        Dim fullname As String = pkgname + "." + clsname
        Dim eventDataClass As String

        ' Chooses the interface the generated class must implement and the event-args type it
        ' receives. The function name is FNCMethod in every case, and None leaves the args type
        ' empty.
        Select Case eventType
            Case Server.Core.EventSpecificData.None
                interfacename = GetType(Server.Core.IInnovatorServerMethod).FullName
                fncname = "FNCMethod"
                eventDataClass = ""
            Case Server.Core.EventSpecificData.SuccessfulLogin
                interfacename = GetType(Server.Core.IOnSuccessfulLoginInnovatorServerMethod).FullName
                fncname = "FNCMethod"
                eventDataClass = GetType(Server.Core.SuccessfulLoginEventArgs).FullName
            Case Server.Core.EventSpecificData.FailedLogin
                interfacename = GetType(Server.Core.IOnFailedLoginInnovatorServerMethod).FullName
                fncname = "FNCMethod"
                eventDataClass = GetType(Server.Core.FailedLoginEventArgs).FullName
            Case Server.Core.EventSpecificData.Logout
                interfacename = GetType(Server.Core.IOnLogoutInnovatorServerMethod).FullName
                fncname = "FNCMethod"
                eventDataClass = GetType(Server.Core.LogoutEventArgs).FullName
            Case Server.Core.EventSpecificData.AfterVersion
                interfacename = GetType(Server.Core.IOnAfterVersionServerMethod).FullName
                fncname = "FNCMethod"
                eventDataClass = GetType(Server.Core.AfterVersionEventArgs).FullName
            Case Server.Core.EventSpecificData.OnActivate
                interfacename = GetType(IOnActivateServerMethod).FullName
                fncname = "FNCMethod"
                eventDataClass = GetType(OnActivateEventArgs).FullName
            Case Server.Core.EventSpecificData.OnAssign
                interfacename = GetType(IOnAssignServerMethod).FullName
                fncname = "FNCMethod"
                eventDataClass = GetType(OnAssignEventArgs).FullName
            Case Server.Core.EventSpecificData.OnClose
                interfacename = GetType(IOnCloseServerMethod).FullName
                fncname = "FNCMethod"
                eventDataClass = GetType(OnCloseEventArgs).FullName
            Case Server.Core.EventSpecificData.OnDelegate
                interfacename = GetType(IOnDelegateServerMethod).FullName
                fncname = "FNCMethod"
                eventDataClass = GetType(OnDelegateEventArgs).FullName
            Case Server.Core.EventSpecificData.OnDue
                interfacename = GetType(IOnDueServerMethod).FullName
                fncname = "FNCMethod"
                eventDataClass = GetType(OnDueEventArgs).FullName
            Case Server.Core.EventSpecificData.OnEscalate
                interfacename = GetType(IOnEscalateServerMethod).FullName
                fncname = "FNCMethod"
                eventDataClass = GetType(OnEscalateEventArgs).FullName
            Case Server.Core.EventSpecificData.OnRefuse
                interfacename = GetType(IOnRefuseServerMethod).FullName
                fncname = "FNCMethod"
                eventDataClass = GetType(OnRefuseEventArgs).FullName
            Case Server.Core.EventSpecificData.OnRemind
                interfacename = GetType(IOnRemindServerMethod).FullName
                fncname = "FNCMethod"
                eventDataClass = GetType(OnRemindEventArgs).FullName
            Case Server.Core.EventSpecificData.OnVote
                interfacename = GetType(IOnVoteServerMethod).FullName
                fncname = "FNCMethod"
                eventDataClass = GetType(OnVoteEventArgs).FullName
            Case Else
                Throw New ArgumentOutOfRangeException("eventType")
        End Select

        ' cache aware method:  on first access to method compile code into a memory assembly and load it in the 
        '  cache.  if needed remove the assembly from the cache and every successful access will actually "touch" 
        '  the assembly to mark it frequently used. once the assembly gets removed from the cache completely on a 
        '  least frequently used strategy, or an assembly gets changed (checksum), it can be unloaded (garbage 
        '  collected). garbage collection of assemblies only occurs when the AppDomain they are loaded into gets 
        '  restarted cache must be indexed by method name, version#, datatype, interfacename

        ASSCACHENAME = AssemblyPrefix & fullname & "#" & datatype & "#" & interfacename

        Dim assembly As Reflection.Assembly = Nothing

        ' Uncached compiles skip the lookup and always rebuild. The key includes the interface
        ' name, so each event-type variant of one method is cached separately, for example
        ' ASSEMBLY#PKG_x.CLS_x#<method type>#<interface full name>.
        If useCache Then assembly = CType(System.Web.HttpRuntime.Cache(ASSCACHENAME), Reflection.Assembly)


        Dim no_result As Boolean = assembly Is Nothing
        If no_result Then
            ' 1) Determine what method config to use

            Dim methodConfig As XmlDocument = GetMethodConfig()

            ' A method type with no Support element for that dialect is rejected before any
            ' compiler is created.
            Dim methodType As XmlElement = methodConfig.SelectSingleNode(MethodSupportPath(datatype))
            If (methodType Is Nothing) Then
                Throw New NotSupportedException("Method type not supported: " & datatype)
            End If

            ' compilerType is used only in the message when the provider cannot be created.
            Dim compilerType As String = methodType.GetAttribute("compiler")
            Dim templateName As String = methodType.GetAttribute("template")
            ' Operating parameters with their defaults. An empty temp dir leaves temp files where
            ' CodeDom places them, DebugServerMethod keeps files and debug info, and
            ' MethodCacheAssembly decides whether a cache-aware compile stores its result.
            Dim tmpFileLocation As String = CType(Server.Core.InnovatorApplication.GetOperatingParameter(_cco.SessionII, "ServerMethodTempDir", ""), String)
            Dim keepFiles As Boolean = CType(Server.Core.InnovatorApplication.GetOperatingParameter(_cco.SessionII, "DebugServerMethod", "false"), Boolean)
            Dim cacheAssm As Boolean = CType(Server.Core.InnovatorApplication.GetOperatingParameter(_cco.SessionII, "MethodCacheAssembly", "true"), Boolean)
            ' Warnings become errors if either the server setting or the method's own flag says
            ' so. The fixed name list is consulted only when both are false.
            Dim treatWarningsAsErrors As Boolean = CType(Server.Core.InnovatorApplication.GetOperatingParameter(_cco.SessionII, "TreatMethodWarningsAsErrors", "false"), Boolean) OrElse _
                                                   method.TreatWarningsAsErrors
            If Not treatWarningsAsErrors Then treatWarningsAsErrors = GetTreatWarningAsErrorSettingForSpecificMethod(method.Name)

            Dim compResult As CompilerResults
            Dim provider As CodeDom.Compiler.CodeDomProvider = Nothing
            Dim lineNumberOffset As Integer
            Try
                ' CreateProvider takes the method type as a language name and throws
                ' ConfigurationException when no provider is registered; the Catch below turns
                ' that into NotSupportedException.
                provider = CodeDom.Compiler.CodeDomProvider.CreateProvider(datatype)

                'make it possible to get underlying template from method code
                '-- using tag "MethodTemplateName=TemplateName;", instead of setting it upon lock
                'in method edit dialog
                Dim tmpIndexOfTemplateName As Integer = fullsource.IndexOf("MethodTemplateName=", StringComparison.Ordinal)
                ' A marker in the source overrides the configured template. Example:
                ' "MethodTemplateName= Foo ;" leaves " Foo ;..." after the marker, the semicolon
                ' is at index 5, and the name becomes "Foo"; only the first marker is read.
                If tmpIndexOfTemplateName >= 0 Then
                    Dim templateNameFromSomething As String = fullsource.Substring(tmpIndexOfTemplateName + ("MethodTemplateName=").Length)

                    tmpIndexOfTemplateName = templateNameFromSomething.IndexOf(";", StringComparison.Ordinal)
                    ' The semicolon must sit at index 1 to 99. An empty name, a missing semicolon
                    ' or one 100 or more characters away keeps the configured template.
                    If tmpIndexOfTemplateName > 0 AndAlso tmpIndexOfTemplateName < 100 Then
                        templateNameFromSomething = templateNameFromSomething.Substring(0, tmpIndexOfTemplateName)
                        templateNameFromSomething = templateNameFromSomething.Trim()
                        templateName = templateNameFromSomething
                    End If
                End If

                ' The template is found by its exact name attribute under MethodConfig.
                Dim templateXPath As String = "/MethodConfig/Template[@name='" & templateName & "']"
                Dim templateElement As XmlElement = CType(methodConfig.SelectSingleNode(templateXPath), XmlElement)
                Dim template As String = templateElement.InnerText
                Dim fltLOset As String = templateElement.GetAttribute("line_number_offset")
                If fltLOset.Length > 0 Then
                    lineNumberOffset = Convert.ToInt32(fltLOset, System.Globalization.CultureInfo.InvariantCulture)
                Else
                    lineNumberOffset = 0
                End If

                ' Method code is inserted first, so any placeholder text inside the method code is
                ' also replaced by the later calls.
                template = template.Replace("$(MethodCode)", fullsource)
                template = template.Replace("$(pkgname)", pkgname)
                template = template.Replace("$(clsname)", clsname)
                template = template.Replace("$(interfacename)", interfacename)
                template = template.Replace("$(fncname)", fncname)

                template = template.Replace("$(EventDataClass)", eventDataClass)

                Dim options As New CompilerParameters
                ' EventDataIsAvailable is defined for every event type except None, letting a
                ' template include the event-args parameter conditionally.
                If Server.Core.EventSpecificData.None <> eventType Then
                    options.CompilerOptions = "/define:EventDataIsAvailable"
                End If
                ' A configured temp directory replaces the default temp file collection; this
                ' happens before KeepFiles is set below, so that setting applies to the collection
                ' actually used.
                If tmpFileLocation.Length > 0 Then
                    options.TempFiles = New TempFileCollection(tmpFileLocation)
                End If

                ' Debug mode writes the DLL to disk with debug information and keeps the temp
                ' files. With a temp dir the output name joins the executing assembly version,
                ' database name, method name and a new id, so each compilation gets its own file.
                If keepFiles Then
                    options.IncludeDebugInformation = True
                    options.GenerateInMemory = False
                    options.TempFiles.KeepFiles = True
                    If tmpFileLocation.Length > 0 Then
                        Dim fileName As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString() & _
                            "." & _cco.DB.DatabaseName & _
                            "." & method.Name & _
                            "." & _cco.Utilities.NewId() & _
                            ".dll"
                        options.OutputAssembly = System.IO.Path.Combine(tmpFileLocation, fileName)
                    End If
                Else
                    ' Otherwise the assembly is built in memory without debug information.
                    options.IncludeDebugInformation = False
                    options.GenerateInMemory = True
                End If

                ' Warning level and treat-as-errors decide which diagnostics exist for
                ' GetBestCompilationResults to count.
                options.WarningLevel = 4

                options.TreatWarningsAsErrors = treatWarningsAsErrors

                ' work-around for now. need to replace with cleaner parameterization of imports  (simply add a import or reference) 
                Dim xpath As String = "/MethodConfig/ReferencedAssemblies/name"
                Dim names As XmlNodeList = methodConfig.SelectNodes(xpath)
                ' Each configured reference has $(binpath) replaced with the bin folder under the
                ' application base directory.
                For Each node As XmlNode In names
                    options.ReferencedAssemblies.Add(node.InnerText.Replace("$(binpath)", MapPath("bin")))
                Next
                compResult = provider.CompileAssemblyFromSource(options, template)
            Catch ex As ConfigurationException
                'The compiler specified for the method type was not found.
                Throw New NotSupportedException("Method type compiler not supported: " & datatype & " " & compilerType)
            Finally
                ' The provider is disposed on every path, including the NotSupportedException
                ' rethrow.
                If Not provider Is Nothing Then provider.Dispose()
            End Try

            ' HasErrors is true when any entry is not a warning; with treat-as-errors on, warnings
            ' are reported in the list as well.
            If compResult.Errors.HasErrors Then
                Dim errorsList As New List(Of String)
                Dim theTempFiles As TempFileCollection = compResult.TempFiles
                ' When temp files exist, their count and base path lead the list, and that line
                ' counts as one of the errors.
                If theTempFiles.Count > 0 Then
                    errorsList.Add("Details in " + theTempFiles.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) + " temporary files" & vbCrLf & theTempFiles.BasePath)
                End If

                For Each err As CodeDom.Compiler.CompilerError In compResult.Errors
                    ' Warnings are kept only when they are treated as errors; otherwise only real
                    ' errors are listed.
                    If treatWarningsAsErrors OrElse Not err.IsWarning Then
                        errorsList.Add("Line number " & (err.Line - lineNumberOffset).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", Error Number: " & err.ErrorNumber & ", " & err.ErrorText)
                    End If
                Next

                ' With no list from the caller, the errors are thrown as one ApplicationException,
                ' one per line. With a list, they are appended and Nothing is returned so the
                ' caller can compare attempts.
                If errors Is Nothing Then
                    Dim sb As New System.Text.StringBuilder
                    For Each s As String In errorsList
                        sb.AppendLine(s)
                    Next

                    Throw New ApplicationException(sb.ToString())
                Else
                    errors.AddRange(errorsList)
                End If

                Return Nothing
            ElseIf compResult.Errors.HasWarnings AndAlso warnings IsNot Nothing Then
                For Each warn As CodeDom.Compiler.CompilerError In compResult.Errors
                    warnings.Add("Line number " & (warn.Line - lineNumberOffset).ToString(System.Globalization.CultureInfo.InvariantCulture) & ", Warning Number: " & warn.ErrorNumber & ", " & warn.ErrorText)
                Next
            End If

            ' cache the compiled assembly
            assembly = compResult.CompiledAssembly
            ' Only cache-aware calls with MethodCacheAssembly on store the assembly, tied to the
            ' config file so editing that file evicts it. Uncached compiles are never stored.
            If useCache Then
                If cacheAssm Then
                    cache_dependent_on_method_config(ASSCACHENAME, assembly)
                End If
            End If
        End If

        ' Returns the generated class, or Nothing if the template did not declare the expected
        ' package and class.
        Return assembly.GetType(fullname)
    End Function

    ''' <summary>
    ''' Creates the class through its parameterless constructor and calls FNCMethod through the
    ''' interface chosen by eventType. Every event type except None also passes eventData, cast to
    ''' the matching args type, between the input and output documents. A class compiled for a
    ''' different event type fails the CType cast with InvalidCastException.
    ''' </summary>
    Private Sub RunMethod(ByVal methodClass As System.Type, ByVal inDom As XmlDocument, ByVal outDom As XmlDocument, _
                                    ByVal eventType As Aras.Server.Core.EventSpecificData, ByVal eventData As Object)
        ' execute the method and handle errors
        Dim classInstance As Object = System.Activator.CreateInstance(methodClass)
        ' Every run from this Evaluator receives the connection built in the constructor.
        Dim svrConn As Aras.IOM.IServerConnection = IomConnection
        Dim methodInstance As Server.Core.IInnovatorServerMethod
        Select Case eventType
            Case Server.Core.EventSpecificData.None
                methodInstance = CType(classInstance, Server.Core.IInnovatorServerMethod)
                methodInstance.FNCMethod(svrConn, inDom, outDom)
            Case Server.Core.EventSpecificData.SuccessfulLogin
                Dim loginInstance As Server.Core.IOnSuccessfulLoginInnovatorServerMethod
                loginInstance = CType(classInstance, Server.Core.IOnSuccessfulLoginInnovatorServerMethod)
                loginInstance.FNCMethod(svrConn, inDom, CType(eventData, Server.Core.SuccessfulLoginEventArgs), outDom)
            Case Server.Core.EventSpecificData.FailedLogin
                Dim failedLoginInstance As Server.Core.IOnFailedLoginInnovatorServerMethod
                failedLoginInstance = CType(classInstance, Server.Core.IOnFailedLoginInnovatorServerMethod)
                failedLoginInstance.FNCMethod(svrConn, inDom, CType(eventData, Server.Core.FailedLoginEventArgs), outDom)
            Case Server.Core.EventSpecificData.Logout
                Dim logoutInstance As Server.Core.IOnLogoutInnovatorServerMethod
                logoutInstance = CType(classInstance, Server.Core.IOnLogoutInnovatorServerMethod)
                logoutInstance.FNCMethod(svrConn, inDom, CType(eventData, Server.Core.LogoutEventArgs), outDom)
            Case Server.Core.EventSpecificData.AfterVersion
                Dim afterVersionInstance As Server.Core.IOnAfterVersionServerMethod
                afterVersionInstance = CType(classInstance, Server.Core.IOnAfterVersionServerMethod)
                afterVersionInstance.FNCMethod(svrConn, inDom, CType(eventData, Server.Core.AfterVersionEventArgs), outDom)
            Case Server.Core.EventSpecificData.OnActivate
                Dim onActivateInstance As IOnActivateServerMethod
                onActivateInstance = CType(classInstance, IOnActivateServerMethod)
                onActivateInstance.FNCMethod(svrConn, inDom, CType(eventData, OnActivateEventArgs), outDom)
            Case Server.Core.EventSpecificData.OnAssign
                Dim onAssignInstance As IOnAssignServerMethod
                onAssignInstance = CType(classInstance, IOnAssignServerMethod)
                onAssignInstance.FNCMethod(svrConn, inDom, CType(eventData, OnAssignEventArgs), outDom)
            Case Server.Core.EventSpecificData.OnClose
                Dim onCloseInstance As IOnCloseServerMethod
                onCloseInstance = CType(classInstance, IOnCloseServerMethod)
                onCloseInstance.FNCMethod(svrConn, inDom, CType(eventData, OnCloseEventArgs), outDom)
            Case Server.Core.EventSpecificData.OnDelegate
                Dim onDelegateInstance As IOnDelegateServerMethod
                onDelegateInstance = CType(classInstance, IOnDelegateServerMethod)
                onDelegateInstance.FNCMethod(svrConn, inDom, CType(eventData, OnDelegateEventArgs), outDom)
            Case Server.Core.EventSpecificData.OnDue
                Dim onDueInstance As IOnDueServerMethod
                onDueInstance = CType(classInstance, IOnDueServerMethod)
                onDueInstance.FNCMethod(svrConn, inDom, CType(eventData, OnDueEventArgs), outDom)
            Case Server.Core.EventSpecificData.OnEscalate
                Dim onEscalateInstance As IOnEscalateServerMethod
                onEscalateInstance = CType(classInstance, IOnEscalateServerMethod)
                onEscalateInstance.FNCMethod(svrConn, inDom, CType(eventData, OnEscalateEventArgs), outDom)
            Case Server.Core.EventSpecificData.OnRefuse
                Dim onRefuseInstance As IOnRefuseServerMethod
                onRefuseInstance = CType(classInstance, IOnRefuseServerMethod)
                onRefuseInstance.FNCMethod(svrConn, inDom, CType(eventData, OnRefuseEventArgs), outDom)
            Case Server.Core.EventSpecificData.OnRemind
                Dim onRemindInstance As IOnRemindServerMethod
                onRemindInstance = CType(classInstance, IOnRemindServerMethod)
                onRemindInstance.FNCMethod(svrConn, inDom, CType(eventData, OnRemindEventArgs), outDom)
            Case Server.Core.EventSpecificData.OnVote
                Dim onVoteInstance As IOnVoteServerMethod
                onVoteInstance = CType(classInstance, IOnVoteServerMethod)
                onVoteInstance.FNCMethod(svrConn, inDom, CType(eventData, OnVoteEventArgs), outDom)
            Case Else
                Throw New ArgumentOutOfRangeException("eventType")
        End Select
    End Sub

    ''' <summary>
    '''  this procedure is called while compiler issues are still under review
    ''' This exists to enable individual methods to compile through the 
    ''' server even if they fail to completely comply with FXCOP rules.
    ''' </summary>
    ''' <param name="methodName">The name of the method</param>
    ''' <returns>True (turn on FXCOP testing) or false (server tolerates violations)</returns>
    ''' <remarks>This is designed to evolve and shortly goes away.  
    ''' Review the purpose of all exceptions on a regular basis.
    ''' </remarks>
    Private Shared Function GetTreatWarningAsErrorSettingForSpecificMethod(ByVal methodName As String) As Boolean
        ' Exact method names for which warnings are treated as errors. Array.IndexOf uses default
        ' string equality, so "RenameFile" matches but "renamefile" does not.
        Dim compositeMethodList As String() = New String() { _
            "Methods Summary", _
            "Add to select vault_url_pattern", _
            "Activity2Update Validation", _
            "APQP_isValueInList", _
            "APQP_unlockAllGrid", _
            "APQP_onAfterAddPartChar", _
            "APQP_onBeforeAddUpdatePP", _
            "Associate files", _
            "Build Dashboard", _
            "Business Calendar Compile", _
            "Calculate Metric Value", _
            "CAD init mass conversion", _
            "CAD native clean props", _
            "CAD native init dependencies", _
            "CAD native set props", _
            "Calculate Average Release Time", _
            "Cause Occurrence Frequency", _
            "checkChars", _
            "Check if parent is CAD", _
            "Check,Setup Project For Update", _
            "configuration_onafterget", _
            "ConflictDetection_NO_PERMISSION", _
            "ConflictDetection_NOT_LATEST", _
            "ConflictDetection_NOT_LOCKED", _
            "ConflictDetection_NOT_UNIQUE", _
            "Control Detection Frequency", _
            "Core_ItemTypeHistoryConfigReport", _
            "dailyUpdate", _
            "deleteProjectTree", _
            "Effect Severity Frequency", _
            "FE_ChangeFileName", _
            "FE_CopyFileToContainer", _
            "FE_DeleteFileExchangePackageFile", _
            "FE_GetFilesFromItemtype", _
            "FE_GetItemTypeForDilaogAddFile", _
            "FE_PromoteFileExchangePackage", _
            "FE_SaveAsFileExchangePackage", _
            "FE_SetFilePackageProperties", _
            "FE_SetInitValueToPackageFiles", _
            "FE_UpdateFileExchangePackage", _
            "FE_UpdatePackageAfterAssignTeam", _
            "FeatureLicenseKeyedName", _
            "FMEA_Action_checkIsAlias", _
            "Identity Membership Report", _
            "ItemType Definition Report", _
            "GetClassWhereUsed", _
            "GroupResubmitReplicationTxn", _
            "History_whereTemplateUsed", _
            "Identity_IsClassificationValid", _
            "IdentityMemberValidation", _
            "OnAfterAddActivityAssignment", _
            "OnAfterGet_Operation", _
            "onBeforeAddReadPriority", _
            "OnBeforeAddSequence", _
            "onBeforeAddUpdateLocated", _
            "OnBeforeAddUpdateSavedSearch", _
            "onBeforeAddVariable", _
            "onCompleteActivity", _
            "onSaveActivity2", _
            "onAfterUpdate FMEA Acion", _
            "OnBeforeLockFMEA", _
            "RenameFile", _
            "Schedule Project", _
            "Update Project", _
            "UpdateActivity2", _
            "Validate Activity2 Assignment", _
            "PE_ChangeItemTransition", _
            "PE_CheckChangeItemUsage", _
            "PE_clean_has_change_pending_prop", _
            "PE_clean_has_files_prop", _
            "PE_CreateNewRevision", _
            "PE_DynamicWorkflowAssignments", _
            "PE_EditAML", _
            "PE_EnforceSharedFile", _
            "PE_GetResolvedStructure", _
            "PE_ManualRelease", _
            "PE_MCO_PostReleasedHandler", _
            "PE_MCOAffectedPartPromotion", _
            "PE_OnChangeItemReleased", _
            "PE_populate_related_id_item", _
            "PE_RetrieveCADParts", _
            "PE_RollupAllPartsInDB", _
            "PE_SearchPartCircularReferences", _
            "PE_update_has_files_flag", _
            "PM_onAfterUpdateAct2Assgmnts", _
            "Project Rollup", _
            "PublishWebService", _
            "PM_hndle_scheduling_update_modes", _
            "PM_SU_modes_onAfterUnlock", _
            "restrictAffectedTypeOnServer", _
            "ResubmitReplicationTxn", _
            "Set Federated Prop vault_url", _
            "Set Release Date", _
            "ShowProjectInternals", _
            "SPDocLibDef_onAfterAdd", _
            "SPDocLibDef_onAfterGet", _
            "SPDocLibDef_onBeforeDelete", _
            "SPDocument_onAdd", _
            "SPDocument_onDelete", _
            "SPDocument_onLock", _
            "Task AfterGet", _
            "Task BeforeGet", _
            "TeamIdentity_IsTeamRoleValid", _
            "TR_AddTradingPartners", _
            "TR_CheckSystemIdentity", _
            "TR_CheckTruCoreUser", _
            "TR_CreateTruCoreUser", _
            "TR_EnabelByUserId", _
            "TR_GetAvailableTransactionByUser", _
            "TR_GetLocationName", _
            "TR_GetPotencialTradingPartners", _
            "TR_GetTradingPartnersByIdlist", _
            "TR_GetTradingPartnersByUser", _
            "TR_GetTransactionFiles", _
            "TR_GetTelrivexUsers", _
            "TR_PickIdentityWithTruCoreUser", _
            "TR_RemoveTradingPartners", _
            "TR_SendInvitesToPartners", _
            "VerifyWSConfiguration"}

        ' IndexOf returns -1 when the name is absent, so unlisted names give False.
        Return (Array.IndexOf(Of String)(compositeMethodList, methodName) <> -1)
    End Function

    ''' <summary>
    ''' Reads the method_config operating parameter, defaulting to method-config.xml, and resolves
    ''' it against the application base directory. It is called both to load the config and to build
    ''' every cache dependency.
    ''' </summary>
    Private Function get_method_config_filename() As String
        ' this call is slow since it results in a transaction
        Dim method_config_filename As String = _
            CType(Server.Core.InnovatorApplication.GetOperatingParameter(_cco.SessionII, "method_config", "method-config.xml"), String)
        Return MapPath(method_config_filename)
    End Function

    ''' <summary>
    ''' Returns a document containing the evaluator config
    ''' 
    ''' Simply wraps the call to GetMethodConfig. 
    ''' </summary>
    ''' <returns>
    ''' The evaluator configuration.
    ''' </returns>
    <Obsolete("Obsolete starting from 9.3 SP5. Use GetMethodConfig instead.", False)> _
    Public Function get_method_config() As XmlDocument
        ' Gives the same document, with the same caching, as GetMethodConfig.
        Return GetMethodConfig()
    End Function

    ''' <summary>
    ''' Returns a document containing the evaluator config
    ''' </summary>
    ''' <returns>The evaluator configuration.</returns>
    Public Function GetMethodConfig() As XmlDocument
        ' make the config file only load once
        Dim methodConfig As XmlDocument = CType(System.Web.HttpRuntime.Cache("METHOD_CONFIG"), XmlDocument)
        ' A cached document is shared by all callers and returned without touching the file; the
        ' file dependency is what evicts it when the file changes.
        If Not (methodConfig Is Nothing) Then
            Return methodConfig
        End If

        Dim file As String = get_method_config_filename()
        methodConfig = Server.Core.XML.CreateNewXMLDocument()
        ' Whitespace nodes are kept, so template text is read back as written.
        methodConfig.PreserveWhitespace = True
        methodConfig.Load(file)

        ' if debugging is off then cache forever
        Dim cacheConfig As String = CType(Server.Core.InnovatorApplication.GetOperatingParameter(_cco.SessionII, "MethodCacheConfig", "true"), String)
        ' Only a value equal to "true" caches the document; any other value reloads the file on
        ' every call.
        If (cacheConfig = "true") Then cache_dependent_on_method_config("METHOD_CONFIG", methodConfig)

        Return methodConfig
    End Function

    ''' <summary>
    ''' Inserts with a file dependency on the method config file, so editing or deleting that file
    ''' evicts the entry. The absolute expiry of 86,400,000 seconds lies 1,000 days ahead, no
    ''' sliding expiry applies, and High priority keeps it among the last removed under memory
    ''' pressure.
    ''' </summary>
    Private Sub cache_dependent_on_method_config(ByVal key As String, ByVal value As Object)
        Using cd As New System.Web.Caching.CacheDependency(get_method_config_filename())
            System.Web.HttpRuntime.Cache.Insert(key, value, cd, Date.Now.AddSeconds(86400000.0), TimeSpan.Zero, System.Web.Caching.CacheItemPriority.High, Nothing)
        End Using
    End Sub

    ''' <summary>
    ''' Builds the method support path
    ''' </summary>
    ''' <param name="name">The name to apply to the supported path.</param>
    ''' <returns>The XPath of the support element.</returns>
    ''' <remarks>Makes it easy to change system to use array lookup if need be.
    ''' </remarks>
    Private Shared Function MethodSupportPath(ByVal name As String) As String
        ' Example: "VB" gives /MethodConfig/Support[@dialect='VB']; the name is inserted verbatim
        ' between single quotes.
        Return "/MethodConfig/Support[@dialect='" & name & "']"
    End Function

    ''' <summary>
    ''' Used during method type replacement
    ''' </summary>
    ''' <param name="name">The methodtype of the method.</param>
    ''' <returns>True if the method type is supported.</returns>
    ''' <remarks>
    ''' Application for other reasons are dubious. Good applications include
    ''' determining how to generates events and copies.  Dubious applications include
    ''' doing a pre-compile before a SQL operation (additional overhead if successful + 
    ''' operations can fail for other reasons.  Has runtime consequences in areas
    ''' like workflow, permission checks, etc.
    ''' </remarks>
    Friend Function MethodTypeSupported(ByVal name As String) As Boolean
        ' Support depends only on a Support element with a matching dialect; whether the compiler
        ' can load is checked separately by CompilerCanBeLoaded.
        If (GetMethodConfig().SelectSingleNode(MethodSupportPath(name)) Is Nothing) Then
            Return False
        End If
        Return True
    End Function

    Private Shared Function find_type_by_typename(ByVal ass As Assembly, ByVal name As String) As Type
        ' Linear scan comparing full type names exactly; returns the first match.
        For Each t As Type In ass.GetTypes
            If t.FullName = name Then Return t
        Next
        Return Nothing
    End Function

    Private Shared Function find_assembly_by_typename(ByVal name As String) As Assembly
        ' Searches only assemblies already loaded in the current AppDomain and returns the first
        ' one that declares the type.
        For Each a As Assembly In System.AppDomain.CurrentDomain.GetAssemblies()
            Dim t As Type = find_type_by_typename(a, name)
            If t IsNot Nothing Then Return a
        Next
        Return Nothing
    End Function

    Friend Function GetCompilerName(ByVal methodType As String) As String
        Dim doc As XmlDocument = GetMethodConfig()
        ' Reads the compiler attribute of the dialect's Support element.
        Dim n As XmlElement = doc.SelectSingleNode(MethodSupportPath(methodType))
        Return n.GetAttribute("compiler")
    End Function

    ''' <summary>
    ''' Verify the availability of a compiler to support the target methodType.
    ''' </summary>
    ''' <param name="methodType">The methodType name passed in.</param>
    ''' <returns>Assertion variable.</returns>
    <SuppressMessage("Microsoft.Reliability", "CA2001:AvoidCallingProblematicMethods", MessageId:="System.Reflection.Assembly.LoadFrom")>
    Friend Function CompilerCanBeLoaded(ByVal methodType As String) As Boolean
        ' The compiler attribute is treated as a full type name. If any loaded assembly declares
        ' that type, the compiler counts as available without loading anything.
        Dim doc As XmlDocument = GetMethodConfig()
        Dim n As XmlElement = doc.SelectSingleNode(MethodSupportPath(methodType))
        Dim compiler As String = n.GetAttribute("compiler")

        'We will scan the current AppDomain looking for the FullName assumed to be the name of a class. finding the type by class name is much better than looking up the assembly name, but this is made impossible by the compiler design
        Dim loadedAssembly As Assembly = find_assembly_by_typename(compiler)

        'If we can't find the assembly by type, we'll look up the expected assembly name and try to load it. There are more cycles and more error opportunities here 
        If Not loadedAssembly Is Nothing Then
            Return True
        End If

        Dim assemblyName As String
        Try
            ' Otherwise the AssemblyName attribute is loaded: as a file path through LoadFrom when
            ' AssemblyNameType is "partial", else as an assembly name through Load. Any exception
            ' during loading returns False.
            assemblyName = n.GetAttribute("AssemblyName")
            Dim assemblyNameType As String = n.GetAttribute("AssemblyNameType")

            If (assemblyNameType = "partial") Then
                'still support partial name in case somebody uses relative path.
                loadedAssembly = Assembly.LoadFrom(assemblyName)
            Else
                loadedAssembly = Reflection.Assembly.Load(assemblyName)
            End If
        Catch ex As Exception
            Return False
        End Try

        ' A successful load is enough to return True; the loaded assembly is not searched for the
        ' compiler type.
        If loadedAssembly Is Nothing Then
            Return False
        End If

        Return True
    End Function

End Class
End Namespace
