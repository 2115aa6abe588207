/*
 * Compiles the source code of stored server methods into assemblies and runs them. The method's
 * code is spliced into a template from an XML configuration file and compiled with the CodeDom
 * provider for its language. The compiled class is then created and called through an interface
 * that depends on the kind of event being handled. The parsed configuration and compiled
 * assemblies are kept in the ASP.NET runtime cache with a file dependency on the configuration, so
 * editing that file drops them. DoEval compiles (using the cache) and runs. DoCompile and
 * GetBestCompilationResults compile without the cache, trying every event kind, to report
 * diagnostics.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Security.Permissions;
using System.Text;
using System.Web;
using System.Web.Caching;
using System.Xml;

using System.Configuration;
using System.CodeDom;
using System.CodeDom.Compiler;
using Aras.IOM;
using Aras.Server.Core;
using Aras.Web.Configuration;
using Aras.Diagnostics;
using Aras.VisualBasic.CompilerServices;

namespace Aras.IOME
{
/// <summary>
/// Turns one method's stored code into a runnable type and invokes it. It holds per-call state: the
/// call context, and one server connection built from it that every run of this instance shares.
/// </summary>
public class Evaluator
{
    /// <summary>
    /// Call context supplying the session used for operating parameters, the method-info cache, the
    /// database name and the id generator.
    /// </summary>
    private readonly CallContext _cco;
    /// <summary>
    /// Connection created once in the constructor and passed as the first argument to every
    /// compiled method's FNCMethod.
    /// </summary>
    private readonly IServerConnection _innovatorServerConnection;

    /// <summary>
    /// Resolves a path against the application's base directory. Path.Combine returns the second
    /// part unchanged when it is already rooted, so an absolute configured path is used as given.
    /// </summary>
    private static string MapPath(string path)
    {
        var appDir = AppDomain.CurrentDomain.BaseDirectory;
        var result = Path.Combine(appDir, path);
        return result;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="Evaluator"/> class.
    /// </summary>
    /// <param name="callContext">The call context.</param>
    public Evaluator(CallContext callContext)
    {
        _cco = callContext;
        // Every method run through this evaluator receives this same connection object.
        _innovatorServerConnection = new IOMConnection(callContext);
    }

    /// <summary>
    /// Exposes the connection shared by methods run from this evaluator.
    /// </summary>
    internal IServerConnection IomConnection
    {
        get { return _innovatorServerConnection; }
    }

    /// <summary>
    /// Compile-then-run path for a live event. The type comes from the cache when possible; compile
    /// errors are thrown rather than collected, because no error list is passed down.
    /// </summary>
    internal void DoEval(CacheMethodInfo method, XmlDocument inDom, XmlDocument outDom, EventSpecificData eventSpecificData, object eventData)
    {
        Type methodClass;

        // Passing true makes CompileMethod look up and store the assembly in the runtime cache, so
        // repeated calls for the same checksum, language and interface skip compilation.
        methodClass = CompileMethod(method, eventSpecificData, true /* use cache */);

        // eventSpecificData must be the same value used to compile, because RunMethod casts the
        // instance to the interface that matches it.
        RunMethod(methodClass, inDom, outDom,  eventSpecificData, eventData);
    }

    /// <summary>
    /// Compiles a method looked up by id for diagnostics, trying every event kind and keeping the
    /// best attempt. Warnings are gathered but discarded here; only errors matter to the caller.
    /// </summary>
    public Type DoCompile(string methodId)
    {
        var method = _cco.Cache.GetMethodInfoFromCache(methodId);

        List<string> errors = new List<string>();
        List<string> warnings = new List<string>();

        var methodClass = GetBestCompilationResults(method, errors, warnings);

        // Any remaining error means even the best variant failed. All messages are joined one per
        // line into a single ApplicationException; on success the type is returned even if
        // warnings were produced.
        if (0 < errors.Count)
        {
            StringBuilder errorsBuilder = new StringBuilder();

            foreach (string error in errors)
            {
                errorsBuilder.Append(error);
                errorsBuilder.AppendLine();
            }

            throw new System.ApplicationException(errorsBuilder.ToString());
        }

        return methodClass;
    }

    /// <summary>
    /// Cache-aware overload used by DoEval. Null error and warning lists make a failed compile
    /// throw instead of returning null.
    /// </summary>
    private Type CompileMethod(CacheMethodInfo method, EventSpecificData eventSpecificData, bool useCache)
    {
        return CompileMethod(method, eventSpecificData, useCache, null, null);
    }

     /// <summary>
     /// Compiles the method once for each event kind, without the cache, and keeps the attempt with
     /// the fewest errors, breaking ties by fewest warnings. It fills the caller's lists with that
     /// attempt's messages and returns its type, or null if it failed.
     /// </summary>
     internal Type GetBestCompilationResults(CacheMethodInfo method, List<string> errors, List<string> warnings)
    {
        Type bestReturns = null;
        List<string> bestErrors = null;
        List<string> bestWarnings = null;

        // Both minimums start at int.MaxValue, so the first variant is always accepted as the
        // initial best.
        int minErrors = int.MaxValue;
        int minWarnings = int.MaxValue;

        // Variants are tried in the order Enum.GetValues returns them; an earlier variant wins
        // ties, since the comparison below is strict.
        foreach (EventSpecificData eventData in Enum.GetValues(typeof (EventSpecificData)))
        {
            var loopErrors = new List<string>();
            var loopWarnings = new List<string>();

            // useCache is false, so every variant is compiled fresh and nothing is stored. Passing
            // non-null lists makes compile errors come back in loopErrors instead of being thrown.
            var loopReturns = CompileMethod(method, eventData , false, loopErrors, loopWarnings);

            // && binds tighter than ||: take this variant if it has fewer errors, or equal errors
            // and fewer warnings. Example: 3 errors/0 warnings is kept; a later 3 errors/1 warning
            // is not; a later 0 errors replaces it.
            if ((loopErrors.Count < minErrors) || (loopErrors.Count == minErrors) && (loopWarnings.Count < minWarnings)) 
            {
                minErrors = loopErrors.Count;
                minWarnings = loopWarnings.Count;

                bestErrors = loopErrors;
                bestWarnings = loopWarnings;
                bestReturns = loopReturns;
            }

            // Once a variant compiles without errors the search stops, even if it has warnings, so
            // a later variant with fewer warnings is never considered.
            if ((0 == minErrors && 0 == minWarnings) || (0 == minErrors))
            {
                break;
            }
        }

        // The best lists are null only when no variant was compiled at all.
        if (null != bestErrors)
        {
            errors.AddRange(bestErrors);
        }

        if (null != bestWarnings)
        {
            warnings.AddRange(bestWarnings);
        }

        return bestReturns;
    }

    /// <summary>
    /// Builds the assembly for one method and one event kind, or fetches it from the cache, and
    /// returns the generated class. Without error lists, compile errors throw; with them, errors
    /// are appended and null is returned.
    /// </summary>
    [SuppressMessage("Microsoft.Reliability", "CA2001:AvoidCallingProblematicMethods", MessageId = "System.Reflection.Assembly.LoadFrom")]
    private Type CompileMethod(CacheMethodInfo method,
                                EventSpecificData eventSpecificData,
                                bool useCache,
                                List<string> errors,
                                List<string> warnings)
    {
        String methodType, methodCode, nameSpace, packageName, className, key;
        String interfaceName, eventDataClass;
        Type retval = null;
        Assembly tempAssembly = null;
        XmlNode methodConfig;
        XmlElement methodSupportElement;
        XmlElement templateElement;
        CodeDomProvider compiler = null;
        CompilerResults compilerResult=null;
        int lineNumberOffset = 0;

        methodType = method.MethodType;
        methodCode = method.MethodCode;

        // The checksum becomes part of a namespace and class name, so '=', '+' and '/' are
        // replaced. Example: checksum "ab+c/d=" gives "ab_Pc_Sd_E", hence
        // PKG_ab_Pc_Sd_E.CLS_ab_Pc_Sd_E. Identical code therefore shares names and cache entries.
        nameSpace = method.CheckSum.Replace("=", "_E").Replace("+", "_P").Replace("/", "_S");
        packageName = "PKG_" + nameSpace;
        className = "CLS_" + nameSpace;

        // Each event kind picks the interface the generated class must implement and the
        // event-args type substituted into the template. None gets no args type, so its template
        // variant has no event data.
        switch(eventSpecificData)
        {
            case EventSpecificData.None:
                interfaceName = "Aras.Server.Core.IInnovatorServerMethod";
                eventDataClass = "";
                break;
            case EventSpecificData.FailedLogin:
                interfaceName = "Aras.Server.Core.IOnFailedLoginInnovatorServerMethod";
                eventDataClass = "Aras.Server.Core.FailedLoginEventArgs";
                break;
            case EventSpecificData.SuccessfulLogin:
                interfaceName = "Aras.Server.Core.IOnSuccessfulLoginInnovatorServerMethod";
                eventDataClass = "Aras.Server.Core.SuccessfulLoginEventArgs";
                break;
            case EventSpecificData.Logout:
                interfaceName = "Aras.Server.Core.IOnLogoutInnovatorServerMethod";
                eventDataClass = "Aras.Server.Core.LogoutEventArgs";
                break;
            case EventSpecificData.OnVote:
                interfaceName = "Aras.Workflow.IOnVoteServerMethod";
                eventDataClass = "Aras.Workflow.OnVoteEventArgs";
                break;
            case EventSpecificData.OnRefuse:
                interfaceName = "Aras.Workflow.IOnRefuseServerMethod";
                eventDataClass = "Aras.Workflow.OnRefuseEventArgs";
                break;
            case EventSpecificData.OnDue:
                interfaceName = "Aras.Workflow.IOnDueServerMethod";
                eventDataClass = "Aras.Workflow.OnDueEventArgs";
                break;
            case EventSpecificData.OnAssign:
                interfaceName = "Aras.Workflow.IOnAssignServerMethod";
                eventDataClass = "Aras.Workflow.OnAssignEventArgs";
                break;
            case EventSpecificData.OnClose:
                interfaceName = "Aras.Workflow.IOnCloseServerMethod";
                eventDataClass = "Aras.Workflow.OnCloseEventArgs";
                break;
            case EventSpecificData.OnActivate:
                interfaceName = "Aras.Workflow.IOnActivateServerMethod";
                eventDataClass = "Aras.Workflow.OnActivateEventArgs";
                break;
            case EventSpecificData.OnRemind:
                interfaceName = "Aras.Workflow.IOnRemindServerMethod";
                eventDataClass = "Aras.Workflow.OnRemindEventArgs";
                break;
            case EventSpecificData.OnEscalate:
                interfaceName = "Aras.Workflow.IOnEscalateServerMethod";
                eventDataClass = "Aras.Workflow.OnEscalateEventArgs";
                break;
            case EventSpecificData.OnDelegate:
                interfaceName = "Aras.Workflow.IOnDelegateServerMethod";
                eventDataClass = "Aras.Workflow.OnDelegateEventArgs";
                break;
            case EventSpecificData.OnGet:
                interfaceName = "Aras.Server.Core.IOnGetServerMethod";
                eventDataClass = "Aras.Server.Core.OnGetEventArgs";
                break;
            case EventSpecificData.OnAfterAdd:
                interfaceName = "Aras.Server.Core.IOnAfterAddServerMethod";
                eventDataClass = "Aras.Server.Core.OnAfterAddEventArgs";
                break;
            case EventSpecificData.OnBeforeUpdate:
                interfaceName = "Aras.Server.Core.IOnBeforeUpdateServerMethod";
                eventDataClass = "Aras.Server.Core.OnBeforeUpdateEventArgs";
                break;
            case EventSpecificData.OnAfterUpdate:
                interfaceName = "Aras.Server.Core.IOnAfterUpdateServerMethod";
                eventDataClass = "Aras.Server.Core.OnAfterUpdateEventArgs";
                break;
            case EventSpecificData.OnAfterVersion:
                interfaceName = "Aras.Server.Core.IOnAfterVersionServerMethod";
                eventDataClass = "Aras.Server.Core.AfterVersionEventArgs";
                break;
            case EventSpecificData.OnBeforeDelete:
                interfaceName = "Aras.Server.Core.IOnBeforeDeleteServerMethod";
                eventDataClass = "Aras.Server.Core.OnBeforeDeleteEventArgs";
                break;
            case EventSpecificData.OnAfterDelete:
                interfaceName = "Aras.Server.Core.IOnAfterDeleteServerMethod";
                eventDataClass = "Aras.Server.Core.OnAfterDeleteEventArgs";
                break;
            case EventSpecificData.OnAfterCopy:
                interfaceName = "Aras.Server.Core.IOnAfterCopyServerMethod";
                eventDataClass = "Aras.Server.Core.OnAfterCopyEventArgs";
                break;
            default:
                // Any enum value without a case here is rejected before compiling.
                throw new ArgumentOutOfRangeException("eventSpecificData");
        }

        // The cache key combines checksum, language and interface. The same code compiled for
        // different event kinds gets separate entries, e.g. "ASSEMBLY#PKG_x.CLS_x#C##<interface>".
        key = "ASSEMBLY#" + packageName + "." + className + "#" + methodType + "#" + interfaceName;

        if (useCache)
        {
            tempAssembly = (Assembly) HttpRuntime.Cache[key];
        }

        // A miss, or a call with useCache false, compiles from scratch.
        if (tempAssembly == null)
        {
            methodConfig = GetMethodConfig();

            // The method's language must have a Support entry in the configuration; otherwise
            // compiling stops with NotSupportedException.
            methodSupportElement = (XmlElement) methodConfig.SelectSingleNode(MethodSupportPath(methodType));

            if (methodSupportElement == null)
            {
                throw new NotSupportedException("Method type not supported: " + methodType);
            }
            // Read only so it can be named in the error message if the provider cannot be created.
            String MethodTypeCompiler = methodSupportElement.GetAttribute("compiler");

            String templateID, templateXPath;
            string StrMethodCode;
            string lineNumberOffsetString;
            bool debugServerMethod;
            bool methodCacheAssembly;
            string TempDir;
            System.CodeDom.Compiler.TempFileCollection TempFiles = null;
            int iMethodTemplateNameStart;

            // Operating parameters for the current session. The defaults are: no custom temp
            // directory, no debug build, assembly caching on, warnings not treated as errors.
            TempDir = Conversions.ToString(InnovatorApplication.GetOperatingParameter(_cco.SessionII, "ServerMethodTempDir", ""));
            debugServerMethod = Conversions.ToBoolean(InnovatorApplication.GetOperatingParameter(_cco.SessionII, "DebugServerMethod", "false"));
            methodCacheAssembly = Conversions.ToBoolean(InnovatorApplication.GetOperatingParameter(_cco.SessionII, "MethodCacheAssembly", "true"));
            // Warnings become errors when the global parameter is true; otherwise the method's own
            // flag decides, and failing that the name list below can still turn it on.
            var treatWarningsAsErrors = Conversions.ToBoolean(InnovatorApplication.GetOperatingParameter(_cco.SessionII, "TreatMethodWarningsAsErrors", "false")) ? true : method.TreatWarningsAsErrors;

            if (!treatWarningsAsErrors)
                treatWarningsAsErrors = GetTreatWarningAsErrorSettingForSpecificMethod(method.Name);
            

            try
            {

                // CreateProvider takes the method type as a language name; an unknown language
                // surfaces as the ConfigurationException caught below.
                compiler = CodeDomProvider.CreateProvider(methodType);
                templateID = methodSupportElement.GetAttribute("template");

                StrMethodCode = methodCode;
                // Method code can override the configured template by containing a
                // MethodTemplateName= marker; the search is ordinal, so the marker is
                // case-sensitive.
                iMethodTemplateNameStart = StrMethodCode.IndexOf("MethodTemplateName=", StringComparison.Ordinal);
                if (iMethodTemplateNameStart >= 0)
                {
                    string templateName = StrMethodCode.Substring(iMethodTemplateNameStart + "MethodTemplateName=".Length);
                    int iMethodTemplateNameEnd = templateName.IndexOf(";", StringComparison.Ordinal);

                    int maximumTemplateNamePossibleLength = 100;
                    // The name must end with ';' within 100 characters. Example:
                    // "MethodTemplateName= Custom ;" yields " Custom " at index 8 and is trimmed
                    // to "Custom". A ';' at position 0, none at all, or one at 100 or beyond keeps
                    // the default template.
                    if (iMethodTemplateNameEnd > 0 && iMethodTemplateNameEnd < maximumTemplateNamePossibleLength)
                    {
                        templateName = templateName.Substring(0, iMethodTemplateNameEnd);
                        templateName = templateName.Trim();
                        templateID = templateName;
                    }
                }

                // Selects the Template element whose name attribute equals the chosen template id.
                templateXPath = "/MethodConfig/Template[@name='" + templateID + "']";
                templateElement = (XmlElement) (methodConfig.SelectSingleNode(templateXPath));
                // From here methodCode holds the template text; the user's original code stays in
                // StrMethodCode for insertion.
                methodCode = templateElement.InnerText;

                // line_number_offset counts the template lines that precede the inserted code, so
                // reported line numbers can refer to the user's code. A missing attribute means 0.
                lineNumberOffsetString = templateElement.GetAttribute("line_number_offset");
                if (lineNumberOffsetString.Length > 0)
                {
                    lineNumberOffset = Convert.ToInt32(lineNumberOffsetString, CultureInfo.InvariantCulture);
                }
                else
                {
                    lineNumberOffset = 0;
                }

                // The user code is inserted first, so any of the later placeholder tokens written
                // in the method's own code are replaced too.
                methodCode = methodCode.Replace("$(MethodCode)", StrMethodCode);
                methodCode = methodCode.Replace("$(pkgname)", packageName);
                methodCode = methodCode.Replace("$(clsname)", className);
                methodCode = methodCode.Replace("$(interfacename)", interfaceName);
                // The entry point is always named FNCMethod, matching the call RunMethod makes
                // through each interface.
                methodCode = methodCode.Replace("$(fncname)", "FNCMethod");
                methodCode = methodCode.Replace("$(EventDataClass)", eventDataClass);

                CompilerParameters cp = new CompilerParameters();
                // The EventDataIsAvailable symbol is defined for every event kind except None, so
                // a template can use conditional compilation to include the event-args parameter.
                if (eventSpecificData != EventSpecificData.None)
                {
                    cp.CompilerOptions = "/define:EventDataIsAvailable";
                }

                // Intermediate compiler files go to the configured directory when one is set;
                // otherwise the provider's default location is used.
                if (TempDir.Length > 0) cp.TempFiles = new TempFileCollection(TempDir);

                // Debug builds write a real file with symbols and keep the temp files so the
                // source can be stepped through; normal builds stay in memory.
                if (debugServerMethod)
                {
                    cp.IncludeDebugInformation = true;
                    cp.GenerateInMemory = false;
                    cp.TempFiles.KeepFiles = true;
                    if (TempDir.Length > 0)
                    {
                        // The file name joins executing-assembly version, database name, method
                        // name and a new id, e.g. "<version>.<db>.<method>.<id>.dll". The new id
                        // keeps each compile distinct.
                        String outputAssemblyFileName = Assembly.GetExecutingAssembly().GetName().Version.ToString() + "." + _cco.DB.DatabaseName + "." + method.Name + "." + _cco.Utilities.NewId() + ".dll";
                        cp.OutputAssembly = Path.Combine(TempDir, outputAssemblyFileName);
                    }
                }
                else
                {
                    cp.IncludeDebugInformation = false;
                    cp.GenerateInMemory = true;
                }
                // Warning level 4 lets lower-severity warnings through too, so they reach the
                // warning list or, with treatWarningsAsErrors, fail the build.
                cp.WarningLevel = 4;
                cp.TreatWarningsAsErrors = treatWarningsAsErrors;
                // Each configured reference may use $(binpath), which becomes the bin folder under
                // the application base directory.
                foreach (XmlNode assemly in methodConfig.SelectNodes("/MethodConfig/ReferencedAssemblies/name"))
                {
                    cp.ReferencedAssemblies.Add(assemly.InnerText.Replace("$(binpath)", MapPath("bin")));
                }
                // The whole generated program is compiled as one source unit.
                compilerResult = compiler.CompileAssemblyFromSource(cp, new[] { methodCode });

            }
            catch (ConfigurationException)
            {
                // Reports the language and configured compiler name instead of the configuration
                // failure.
                throw new NotSupportedException("Method type compiler not supported: " + methodType + " " + MethodTypeCompiler);
            }
            finally
            {
                // Runs whether compilation succeeded or threw, so the provider is released on
                // every path.
                if (null != compiler)
                {
                    compiler.Dispose();
                }
            }

            // HasErrors also covers warnings when the compiler was told to treat them as errors.
            if (compilerResult.Errors.HasErrors)
            {
                var compilerErrors = new List<string>();
                TempFiles = compilerResult.TempFiles;
                // When temp files exist, their count and base path come first in the error list so
                // generated files can be found.
                if (TempFiles.Count > 0)
                {
                    compilerErrors.Add("Details in " + TempFiles.Count.ToString(CultureInfo.InvariantCulture) + " temporary files\r\n" + TempFiles.BasePath);
                }

                foreach (CompilerError CompErr in compilerResult.Errors)
                {
                    // A warning is reported as an error only under treatWarningsAsErrors, matching
                    // what made the compile fail.
                    if (treatWarningsAsErrors || CompErr.IsWarning == false)
                    {
                        compilerErrors.Add("Line number " +
                                (CompErr.Line - lineNumberOffset).ToString(CultureInfo.InvariantCulture) + 
                                ", Error Number: " + 
                                CompErr.ErrorNumber + 
                                ", " + CompErr.ErrorText);
                    }
                }
                
                // Callers that pass no list, such as the DoEval path, get an ApplicationException
                // with one message per line; the failed assembly is never cached.
                if (null == errors)
                {
                    StringBuilder errorBuilder = new StringBuilder();
                    foreach (string error in compilerErrors)
                    {
                        errorBuilder.AppendLine(error);
                    }
                    throw new System.ApplicationException(errorBuilder.ToString());
                }

                errors.AddRange(compilerErrors);

                // With a list supplied, failure is signalled by null so GetBestCompilationResults
                // can compare this attempt with others.
                return null;
            }
            else
            {
                // Compilation succeeded, so every entry in Errors is a warning; they are recorded
                // only if the caller asked for them.
                if (compilerResult.Errors.HasWarnings && (null != warnings))
                {
                    foreach (CompilerError CompErr in compilerResult.Errors)
                    {
                        warnings.Add("Line number " +
                                (CompErr.Line - lineNumberOffset).ToString(CultureInfo.InvariantCulture) + 
                                ", Warning Number: " +
                                CompErr.ErrorNumber +
                                ", " + 
                                CompErr.ErrorText);
                    }
                }
                tempAssembly = compilerResult.CompiledAssembly;

                // Stored only when both the caller and the MethodCacheAssembly parameter allow it.
                // The entry is tied to the configuration file, so editing the file forces a
                // recompile.
                if (useCache && methodCacheAssembly)
                {
                    cache_dependent_on_method_config(key, tempAssembly);
                }
            }
        }
        // Generated code must declare class $(clsname) inside namespace $(pkgname), otherwise
        // GetType finds nothing and null is returned.
        retval = tempAssembly.GetType(packageName + "." + className);
        return retval;
    }

    /// <summary>
    /// Creates an instance of the compiled class and calls FNCMethod through the interface that
    /// eventSpecificData selects, passing the shared connection, the input and output documents,
    /// and, for event kinds, eventData cast to that event's args type.
    /// </summary>
    private void RunMethod(Type methodClass, XmlDocument inDom, XmlDocument outDom, EventSpecificData eventSpecificData, object eventData)
    {
        object methodObject;
        // Needs a public parameterless constructor on the generated class.
        methodObject = Activator.CreateInstance(methodClass);
        // Must mirror the switch in CompileMethod. A class compiled for one interface but run
        // under another, or eventData of the wrong type, fails with InvalidCastException.
        switch (eventSpecificData)
        {
            // The plain case passes no event data, so eventData is ignored.
            case EventSpecificData.None:
                ((IInnovatorServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, outDom);
                break;
            case EventSpecificData.FailedLogin:
                ((IOnFailedLoginInnovatorServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (FailedLoginEventArgs) eventData, outDom);
                break;
            case EventSpecificData.SuccessfulLogin:
                ((IOnSuccessfulLoginInnovatorServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (SuccessfulLoginEventArgs) eventData, outDom);
                break;
            case EventSpecificData.Logout:
                ((IOnLogoutInnovatorServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (LogoutEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnVote:
                ((Aras.Workflow.IOnVoteServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (Aras.Workflow.OnVoteEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnRefuse:
                ((Aras.Workflow.IOnRefuseServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (Aras.Workflow.OnRefuseEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnDue:
                ((Aras.Workflow.IOnDueServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (Aras.Workflow.OnDueEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnAssign:
                ((Aras.Workflow.IOnAssignServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (Aras.Workflow.OnAssignEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnClose:
                ((Aras.Workflow.IOnCloseServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (Aras.Workflow.OnCloseEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnActivate:
                ((Aras.Workflow.IOnActivateServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (Aras.Workflow.OnActivateEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnRemind:
                ((Aras.Workflow.IOnRemindServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (Aras.Workflow.OnRemindEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnEscalate:
                ((Aras.Workflow.IOnEscalateServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (Aras.Workflow.OnEscalateEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnDelegate:
                ((Aras.Workflow.IOnDelegateServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (Aras.Workflow.OnDelegateEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnGet:
                ((IOnGetServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (OnGetEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnAfterAdd:
                ((IOnAfterAddServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (OnAfterAddEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnBeforeUpdate:
                ((IOnBeforeUpdateServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (OnBeforeUpdateEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnAfterUpdate:
                ((IOnAfterUpdateServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (OnAfterUpdateEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnAfterVersion:
                ((IOnAfterVersionServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (AfterVersionEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnBeforeDelete:
                ((IOnBeforeDeleteServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (OnBeforeDeleteEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnAfterDelete:
                ((IOnAfterDeleteServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (OnAfterDeleteEventArgs) eventData, outDom);
                break;
            case EventSpecificData.OnAfterCopy:
                ((IOnAfterCopyServerMethod) methodObject).FNCMethod(_innovatorServerConnection, inDom, (OnAfterCopyEventArgs) eventData, outDom);
                break;
            // Unknown event kinds are rejected here just as they are during compilation.
            default:
                throw new ArgumentOutOfRangeException("eventSpecificData");
        }
    }

    /// <summary>
    /// Gets a value indicating whether [treat warning as error setting for specific method] has been set.
    /// </summary>
    private static bool GetTreatWarningAsErrorSettingForSpecificMethod(string methodName)
    {
        var methodsWithWarning = new[]
                        {
                            "Methods Summary",
                            "Add to select vault_url_pattern",
                            "Activity2Update Validation",
                            "APQP_isValueInList",
                            "APQP_unlockAllGrid",
                            "APQP_onAfterAddPartChar",
                            "APQP_onBeforeAddUpdatePP",
                            "Associate files",
                            "Build Dashboard",
                            "Business Calendar Compile",
                            "Calculate Metric Value",
                            "CAD init mass conversion",
                            "CAD native clean props",
                            "CAD native init dependencies",
                            "CAD native set props",
                            "Calculate Average Release Time",
                            "Cause Occurrence Frequency",
                            "checkChars",
                            "Check if parent is CAD",
                            "Check,Setup Project For Update",
                            "configuration_onafterget",
                            "ConflictDetection_NO_PERMISSION",
                            "ConflictDetection_NOT_LATEST",
                            "ConflictDetection_NOT_LOCKED",
                            "ConflictDetection_NOT_UNIQUE",
                            "Control Detection Frequency",
                            "Core_ItemTypeHistoryConfigReport",
                            "dailyUpdate",
                            "deleteProjectTree",
                            "Effect Severity Frequency",
                            "FE_ChangeFileName",
                            "FE_CopyFileToContainer",
                            "FE_DeleteFileExchangePackageFile",
                            "FE_GetFilesFromItemtype",
                            "FE_GetItemTypeForDilaogAddFile",
                            "FE_PromoteFileExchangePackage",
                            "FE_SaveAsFileExchangePackage",
                            "FE_SetFilePackageProperties",
                            "FE_SetInitValueToPackageFiles",
                            "FE_UpdateFileExchangePackage",
                            "FE_UpdatePackageAfterAssignTeam",
                            "FeatureLicenseKeyedName",
                            "FMEA_Action_checkIsAlias",
                            "Identity Membership Report",
                            "ItemType Definition Report",
                            "GetClassWhereUsed",
                            "GroupResubmitReplicationTxn",
                            "History_whereTemplateUsed",
                            "Identity_IsClassificationValid",
                            "IdentityMemberValidation",
                            "OnAfterAddActivityAssignment",
                            "OnAfterGet_Operation",
                            "onBeforeAddReadPriority",
                            "OnBeforeAddSequence",
                            "onBeforeAddUpdateLocated",
                            "OnBeforeAddUpdateSavedSearch",
                            "onBeforeAddVariable",
                            "onCompleteActivity",
                            "onSaveActivity2",
                            "onAfterUpdate FMEA Acion",
                            "OnBeforeLockFMEA",
                            "RenameFile",
                            "Schedule Project",
                            "Update Project",
                            "UpdateActivity2",
                            "Validate Activity2 Assignment",
                            "PE_ChangeItemTransition",
                            "PE_CheckChangeItemUsage",
                            "PE_clean_has_change_pending_prop",
                            "PE_clean_has_files_prop",
                            "PE_CreateNewRevision",
                            "PE_DynamicWorkflowAssignments",
                            "PE_EditAML",
                            "PE_EnforceSharedFile",
                            "PE_GetResolvedStructure",
                            "PE_ManualRelease",
                            "PE_MCO_PostReleasedHandler",
                            "PE_MCOAffectedPartPromotion",
                            "PE_OnChangeItemReleased",
                            "PE_populate_related_id_item",
                            "PE_RetrieveCADParts",
                            "PE_RollupAllPartsInDB",
                            "PE_SearchPartCircularReferences",
                            "PE_update_has_files_flag",
                            "PM_onAfterUpdateAct2Assgmnts",
                            "Project Rollup",
                            "PublishWebService",
                            "PM_hndle_scheduling_update_modes",
                            "PM_SU_modes_onAfterUnlock",
                            "restrictAffectedTypeOnServer",
                            "ResubmitReplicationTxn",
                            "Set Federated Prop vault_url",
                            "Set Release Date",
                            "ShowProjectInternals",
                            "SPDocLibDef_onAfterAdd",
                            "SPDocLibDef_onAfterGet",
                            "SPDocLibDef_onBeforeDelete",
                            "SPDocument_onAdd",
                            "SPDocument_onDelete",
                            "SPDocument_onLock",
                            "Task AfterGet",
                            "Task BeforeGet",
		                    "TeamIdentity_IsTeamRoleValid",
                            "VerifyWSConfiguration"
                        };
        // Array.IndexOf uses default string equality, so matching is case-sensitive and
        // whole-name; e.g. "checkChars" matches but "CheckChars" does not.
        return (Array.IndexOf(methodsWithWarning, methodName) != -1);
    }

    /// <summary>
    /// The method_config operating parameter names the configuration file, defaulting to
    /// method-config.xml, and is resolved against the application base directory.
    /// </summary>
    private string get_method_config_filename()
    {
        var method_config = Conversions.ToString(InnovatorApplication.GetOperatingParameter(_cco.SessionII, "method_config", "method-config.xml"));
        return MapPath(method_config);
    }

    /// <summary> Use GetMethodConfig instead </summary>
    [Obsolete("Obsolete starting from 9.3 SP5. Use GetMethodConfig instead.")]
    public XmlDocument get_method_config()
    {
        return GetMethodConfig();
    }

    /// <summary>
    /// Gets a method config XmlDocumet
    /// </summary>
    /// <returns></returns>
    public XmlDocument GetMethodConfig()
    {
        XmlDocument methodConfigDocument = (XmlDocument) (HttpRuntime.Cache["METHOD_CONFIG"]);
        if (null != methodConfigDocument)
        {
            return methodConfigDocument;
        }

        string filename = get_method_config_filename();

        // PreserveWhitespace keeps the template text's line breaks and indentation, which the
        // line_number_offset arithmetic and the generated source layout depend on.
        methodConfigDocument = XML.CreateNewXMLDocument();

        methodConfigDocument.PreserveWhitespace = true;
        methodConfigDocument.Load(filename);

        // The document is cached only when MethodCacheConfig compares equal to "true"; otherwise
        // every call reloads the file.
        if (Operators.CompareString(Conversions.ToString(InnovatorApplication.GetOperatingParameter(_cco.SessionII, "MethodCacheConfig", "true")), "true", false) == 0)
        {
            cache_dependent_on_method_config("METHOD_CONFIG", methodConfigDocument);
        }

        return methodConfigDocument;
    }

    /// <summary>
    /// Inserts a value into the runtime cache with a file dependency on the method configuration,
    /// so changing that file removes the value. 86,400,000 seconds is 1000 days of absolute expiry;
    /// TimeSpan.Zero means no sliding expiration.
    /// </summary>
    private void cache_dependent_on_method_config(string key, object value)
    {
        // The dependency object is handed to the cache by Insert, which then monitors the file for
        // that entry.
        using (CacheDependency dependency = new CacheDependency(get_method_config_filename()))
        {
            HttpRuntime.Cache.Insert(key, value, dependency, DateTime.Now.AddSeconds(86400000), TimeSpan.Zero, CacheItemPriority.High, null /*callback*/);  
        }
    }

    private static string MethodSupportPath(string name)
    {
        return "/MethodConfig/Support[@dialect='" + name + "']";
    }

    /// <summary>
    /// True exactly when the configuration has a Support element for the given method type.
    /// </summary>
    internal bool MethodTypeSupported(string name)
    {
        XmlDocument MethodConfig;
        XmlElement MethodSupport;

        MethodConfig = GetMethodConfig();
        MethodSupport = (XmlElement) MethodConfig.SelectSingleNode(MethodSupportPath(name));

        if (MethodSupport != null)
        {
            return true;
        }

        return false;
    }


    /// <summary>
    /// Linear scan of an assembly's types for one whose full name matches, or null if none does.
    /// </summary>
    private static Type find_type_by_typename(Assembly ass, string name)
    {
        foreach (Type t in ass.GetTypes())
        {
            if (Operators.CompareString(t.FullName, name, false) == 0)
            {
                return t;
            }
        }
        return null;
    }

    /// <summary>
    /// Returns the first loaded assembly in the current application domain that defines the named
    /// type, or null.
    /// </summary>
    private static Assembly find_assembly_by_typename(string name)
    {
        foreach (Assembly pAss in AppDomain.CurrentDomain.GetAssemblies())
        {
            if ((find_type_by_typename(pAss, name) != null))
            {
                return pAss;
            }
        }
        return null;
    }

    /// <summary>
    /// Returns the configured compiler type name for a method type; GetAttribute yields an empty
    /// string if the attribute is absent.
    /// </summary>
    internal string GetCompilerName(string methodType)
    {
        XmlDocument config = GetMethodConfig();
        XmlElement support = (XmlElement) config.SelectSingleNode(MethodSupportPath(methodType));
        return support.GetAttribute("compiler");
    }

    [SuppressMessage("Microsoft.Reliability", "CA2001:AvoidCallingProblematicMethods", MessageId = "System.Reflection.Assembly.LoadFrom")]
    internal bool CompilerCanBeLoaded(string methodType)
    {
        XmlDocument config = GetMethodConfig();
        XmlElement support = (XmlElement) config.SelectSingleNode(MethodSupportPath(methodType));
        string typeName = support.GetAttribute("compiler");

        Assembly assembly = find_assembly_by_typename(typeName);
        if (assembly == null)
        {
            try
            {
                var assemblyNAme = support.GetAttribute("AssemblyName");
                // AssemblyNameType "partial" makes AssemblyName be treated as a file path for
                // LoadFrom; any other value treats it as an assembly display name for Load.
                if (Operators.CompareString(support.GetAttribute("AssemblyNameType"), "partial", false) == 0)
                {
                    assembly = Assembly.LoadFrom(assemblyNAme);
                }
                else
                {
                    assembly = Assembly.Load(assemblyNAme);
                }
            }
            catch (Exception)
            {
                return false;
            }
        }
        // Reached with a non-null assembly after a successful load, or from the in-memory search.
        // Only the assembly is checked here, not that the loaded assembly actually defines the
        // compiler type.
        if (assembly == null)
        {
            return false;
        }
        return true;
    }
}
}
