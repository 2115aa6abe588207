/*
 * Collects the server-side helpers for one call context and routes SOAP-style requests to the
 * components that handle them. ApplySoapAction turns the action name into its canonical spelling
 * with TransformSoapActionStyle, parses it into the private SoapActionType enum and passes inDom
 * and outDom to the matching component reached through CCO. When securityCheck is set, a few
 * actions require a super user first; ApplyTemplate feeds loaded templates through the same
 * dispatcher with that check turned off. Many handlers report problems as faults written into
 * outDom, while RollbackTransactions and the file-saving helpers roll back caches and database
 * transactions before raising a general server fault. Other groups generate ids and revisions,
 * build a default form from an item type's properties, rebuild views and keyed names, expand
 * $[...] placeholders in vault URLs and post XML to a vault server over one request object held
 * between the steps of a call.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Security;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using System.Web.Hosting;
using System.Xml;
using Aras.I18NUtils;
using Aras.Net;
using Aras.Server.Core.MetaDataInfo;
using Aras.Server.FileExchange;
using Aras.Server.Licensing;
using Aras.Server.Replication;
using Aras.Server.Security;
using Aras.Utils;
using Aras.VisualBasic;
using Aras.VisualBasic.CompilerServices;
using VB = Microsoft.VisualBasic;

namespace Aras.Server.Core
{
    /// <summary>
    /// All the generic utility functions
    /// </summary>
    public class Utilities : CCProxy, IUtilities
    {
        internal const string FakedDataSource = "00000000000000000000000000000000";
        /// <summary>
        /// Built lazily by IsPropertyNameValidInternal from reserved_words.txt and kept for the
        /// lifetime of this instance, so after the first successful build the file is not read
        /// again by this object.
        /// </summary>
        protected Regex SysNotValidPropertyNames;
        /// <summary>
        /// Web request shared by the steps of SendRequestToVaultServer; it is set back to null when
        /// writing the request or reading the response fails and after the response has been
        /// parsed, so the next call normally builds a fresh request.
        /// </summary>
        private HttpWebRequest _wReq;
        /// <summary>
        /// Password column value read for the vault admin login when SendRequestToVaultServer is
        /// called without credentials; it is then sent in the AUTHPASSWORD header.
        /// </summary>
        private string _internalVadminP;

        /// <summary>
        /// A single static instance shared by every Utilities object; both WhereClauseHelper
        /// accessors overwrite its ErrorLookup with the current call's lookup just before handing
        /// it out.
        /// </summary>
        private static readonly WhereClauseHelper WhereClauseHelperObj = new WhereClauseHelper();
        /// <summary>
        /// Accepts exactly 32 uppercase hexadecimal characters, the format NewId produces;
        /// lowercase digits do not match because the pattern is case-sensitive and compiled without
        /// IgnoreCase.
        /// </summary>
        private static readonly Regex IdRegex = new Regex("^[0-9A-F]{32}$", RegexOptions.Compiled);

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="callContext"></param>
        internal Utilities(CallContext callContext)
            : base(callContext)
        {
        }

        #region IUtilities

        string IUtilities.NewId()
        {
            // The explicit interface members forward to the internal implementations below, so
            // callers through IUtilities and callers inside the assembly get identical behaviour.
            return NewId();
        }

        void IUtilities.RollbackTransactionsAndThrowException(string faultString)
        {
            RollbackTransactionsAndThrowException(faultString);
        }

        DateTime IUtilities.ParseDate(ItemTypeInfo itemType, XmlElement item, string itemId, string propName, string propvalue)
        {
            return ParseDate(itemType, item, itemId, propName, propvalue);
        }

        /// <summary>Provides access to WhereClauseHelper.</summary>
        /// <value>
        /// Instance of WhereClauseHelper type class.
        /// It is initiated with ErrorLookup object of the current Innovator session.
        /// </value>
        /// <returns>
        /// Instance of WhereClauseHelper type class.
        /// It is initiated with ErrorLookup object of the current Innovator session.
        /// </returns>
        WhereClauseHelper IUtilities.WhereClauseHelper
        {
            get
            {
                // The helper is static and shared, so its ErrorLookup is reassigned on every read
                // to point at this call's lookup rather than at whichever call read it last.
                WhereClauseHelperObj.ErrorLookup = CCO.ErrorLookup;
                return WhereClauseHelperObj;
            }
        }

        #endregion

        #region internal methods

        internal WhereClauseHelper WhereClauseHelper
        {
            get
            {
                // Same shared instance as the interface property; this internal accessor performs
                // the same reassignment for callers inside the assembly.
                WhereClauseHelperObj.ErrorLookup = CCO.ErrorLookup;
                return WhereClauseHelperObj;
            }
        }

        /// <summary>Gets result of property name validation.</summary>
        /// <remarks>Compares property name to system criteria (targetKey, assigned_to, callerId).</remarks>
        /// <param name="propertyName">Name of property.</param>
        /// <returns>
        /// True if a propertyName matches system criteria (targetKey, assigned_to, callerId) or property name is valid.
        /// False if a propertyName matches reserved_words.txt.
        /// </returns>
        protected internal bool IsPropertyNameValidInternal(string propertyName)
        {
            // First gate: a name failing the system name pattern is rejected straight away,
            // without loading or consulting the reserved-word list.
            bool result = Constants.SysValidPropNameRe.IsMatch(propertyName);
            if (!result) return result;

            if (SysNotValidPropertyNames == null)
            {
                // The word file is resolved against the application base directory; each line
                // becomes one anchored alternative, so lines 'type' and 'id' build the pattern
                // '^type$|^id$'.
                using (StreamReader sr = new StreamReader(ServerMapPath("reserved_words.txt")))
                {
                    string sregex = "";
                    string sName = null;
                    do
                    {
                        sName = sr.ReadLine();
                        if (sName != null)
                        {
                            // The separator is added only between alternatives, so the first line
                            // starts the pattern without a leading '|'.
                            if (sregex != "") sregex = sregex + "|";
                            sregex = sregex + "^" + sName + "$";
                        }
                    } while (sName != null);
                    // IgnoreCase makes 'ID' collide with a reserved 'id'. An empty file leaves the
                    // pattern empty, which matches any input, so every name would then be reported
                    // invalid.
                    SysNotValidPropertyNames = new Regex(sregex, RegexOptions.IgnoreCase);
                }
            }

            // A name passes only if no reserved word equals the whole name; 'types' is not
            // rejected by a reserved 'type' because each alternative is anchored at both ends.
            return !SysNotValidPropertyNames.IsMatch(propertyName);
        }

        internal string NewId()
        {
            string tempNewIdReturn;
            // Format 'N' gives 32 hex digits without hyphens; upper-casing with the invariant
            // culture makes the result match IdRegex and pass IsIdValid.
            tempNewIdReturn = Guid.NewGuid().ToString("N").ToUpper(CultureInfo.InvariantCulture);
            // Every generated id is written to the debug log under the 'NewID' label, so
            // GenerateNewGuidEx with a large quantity produces one log entry per id.
            CCO.Logger.debuglog("NewID", tempNewIdReturn);
            return tempNewIdReturn;
        }

        private void GenerateNewGuid(XmlDocument outDom)
        {
            // The request is not read at all; the new id is written as an <id> element under the
            // result node that MakeBordersImplementation returns for outDom.
            XmlElement resultNode = XML.MakeBordersImplementation(outDom);
            resultNode = (XmlElement)resultNode.AppendChild(outDom.CreateElement("id"));
            resultNode.InnerText = NewId();
        }

        internal static void BeforeItemTypeLifeCycleSave(XmlElement item)
        {
            // Only items that carry a class_path element are touched; items without one are
            // returned unchanged.
            XmlNode classPath = item.SelectSingleNode("class_path");
            if (classPath == null) return;

            // An empty path, or one whose last '/' is its first character such as '/Root', is
            // reset to null; '/Root/Sub' has its last '/' at index 5 and is kept.
            if (string.IsNullOrEmpty(classPath.InnerText) || classPath.InnerText.LastIndexOf("/", StringComparison.OrdinalIgnoreCase) == 0)
            {
                XML.SetItemPropertyNullInternal(item, "class_path", true);
            }
        }

        internal void GenerateNewGuidEx(XmlDocument inDom, XmlDocument outDom)
        {
            // The quantity attribute is read from the first Item found anywhere in the request; a
            // missing attribute is reported as a fault in outDom rather than thrown.
            XmlAttribute quantityAttrib = (XmlAttribute)inDom.SelectSingleNode("//Item/@" + "quantity");
            string internalErrorDetail;

            if (quantityAttrib == null)
            {
                internalErrorDetail = CCO.ErrorLookup.Lookup("GenerateNewGUIDEx_InternalError");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, internalErrorDetail, "Utilities: GenerateNewGUIDEx: No quantity attribute specified");
                return;
            }

            long quantity = 0;
            string quantityStr = quantityAttrib.InnerText;
            try
            {
                quantity = Conversions.ToLong(quantityStr);
            }
            catch (Exception)
            {
                // Non-numeric text is mapped to -1 so it falls into the same error branch as a
                // negative count, with the original text quoted in the fault detail.
                quantity = -1;
            }

            if (quantity < 0)
            {
                internalErrorDetail = CCO.ErrorLookup.Lookup("GenerateNewGUIDEx_InternalError");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, internalErrorDetail, "Utilities: GenerateNewGUIDEx: Wrong quantity specified (" + quantityStr + ")");
                return;
            }

            // Ids are joined with ';': quantity 3 gives 'A;B;C', 1 gives a single id and 0 gives
            // an empty ids element with no separator.
            StringBuilder resultIds = new StringBuilder();
            if (quantity > 0)
            {
                resultIds.Append(NewId());
            }

            // Starts at 2 because the first id was already appended without a leading separator;
            // for quantity 0 or 1 this loop does not run.
            for (long i = 2; i <= quantity; i++)
            {
                resultIds.Append(";");
                resultIds.Append(NewId());
            }

            // The id list goes into an <ids> element under the response result node, as one text
            // value that callers split on ';'.
            XmlElement resultNode = XML.MakeBordersImplementation(outDom);
            resultNode = (XmlElement)resultNode.AppendChild(outDom.CreateElement("ids"));
            resultNode.InnerText = resultIds.ToString();
        }

        private void ServerErrorTest(XmlDocument inDom, XmlDocument outDom)
        {
            // Test hook that deliberately produces a failure chosen by the 'error' property; each
            // comparison upper-cases both sides, so the value is matched without regard to case.
            XmlElement item = CCO.XML.GetNotNullRequestItem(inDom);
            string error = GetItemProperty(item, "error");
            string internalErrorDetail;

            if (string.Compare(VB.Strings.UCase(error), VB.Strings.UCase("SendErrorAndStop"), false) == 0)
            {
                // Rolls back and throws, so the return after it is never reached.
                RollbackTransactionsAndThrowException("testing SendErrorAndStop");
                return;
            }
            else if (string.Compare(VB.Strings.UCase(error), VB.Strings.UCase("divide-by-zero"), false) == 0)
            {
                // rrr is sin²+cos² of a random angle, which is 1 up to rounding that
                // Conversions.ToInteger removes, so rrInt is 1000 and the integer division by
                // rrInt - 1000 divides by zero and throws DivideByZeroException.
                double rr = Conversions.ToDouble(VB.VBMath.Rnd()) / 0.007297351;
                double rrr = Math.Sin(rr) * Math.Sin(rr) + Math.Cos(rr) * Math.Cos(rr);
                int rrInt = Conversions.ToInteger(rrr) * 1000;
                int divideResult = Conversions.ToInteger(1 / (rrInt - 1000));
                string sError = Conversions.ToString(divideResult);
                RollbackTransactionsAndThrowException("You should never get here: " + sError);
                return;
            }
            else if (string.Compare(VB.Strings.UCase(error), VB.Strings.UCase("infinite-loop"), false) == 0)
            {
                long I1 = 0;
                long I2 = 0;
                long L = 0;
                // I1*1000000 equals I2*999999 only when I2 is a multiple of 1000000, because the
                // two factors share no divisor; no I2 up to 999999 qualifies, so the loops run all
                // of roughly 10^12 iterations.
                for (I1 = 1; I1 <= 999999; I1++)
                {
                    for (I2 = 1; I2 <= 999999; I2++)
                    {
                        L = I1 * 1000000 - I2 * 999999;
                        if (L == 0)
                        {
                            RollbackTransactionsAndThrowException("Diophantine " + I1.ToString(CultureInfo.InvariantCulture) + " " + I2.ToString(CultureInfo.InvariantCulture));
                        }
                    }
                }
                // Reached only if the nested loops finish; the outcome is then the same fault as
                // for an unrecognized error value.
                internalErrorDetail = CCO.ErrorLookup.Lookup("ServerErrorTest_InternalError");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, internalErrorDetail);
                return;
            }

            internalErrorDetail = CCO.ErrorLookup.Lookup("ServerErrorTest_InternalError");
            // Any other error value, including an empty one, only produces a general fault in
            // outDom.
            XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, internalErrorDetail);
        }


        #region RollbackTransactions...AndThrowException
        /// <summary>
        /// Perform rollback database transactions for database aliases and throws InnovatorServerException with specified error message.
        /// Please note that after this call session.databaseName alias may be left in transaction.
        /// Use CCO.DB.RollbackDBTransactions to rollback all DB transactions.
        /// </summary>
        /// <param name="faultString"></param>
        internal void RollbackTransactionsAndThrowException(string faultString)
        {
            // Caches and database transactions are rolled back before the fault is raised; if the
            // rollback itself fails, its own exception is thrown instead of the one requested
            // here.
            RollbackTransactions();
            throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, faultString);
        }

        /// <summary>
        /// Perform rollback database transactions for database aliases and throws InnovatorServerException with specified error code and error text.
        /// Please note that after this call session.databaseName alias may be left in transaction.
        /// Use CCO.DB.RollbackDBTransactions to rollback all DB transactions.
        /// </summary>
        /// <param name="faultCode"></param>
        /// <param name="faultString"></param>
        internal void RollbackTransactionsAndThrowException(XmlQualifiedName faultCode, string faultString)
        {
            // Same as the overload above but lets the caller choose the fault code of the
            // exception.
            RollbackTransactions();
            throw new InnovatorServerException(faultCode, faultString);
        }

        /// <summary>
        /// Perform rollback database transactions for database aliases.
        /// Please note that after this call session.databaseName alias may be left in transaction.
        /// Use CCO.DB.RollbackDBTransactions to rollback all DB transactions.
        /// </summary>
        internal void RollbackTransactions()
        {
            string errMsg = "";

            try
            {
                // Cache rollback is attempted first; an exception is caught so that the database
                // rollback below still gets its turn.
                CCO.Cache.RollBackAllServerCaches();
            }
            catch (Exception E)
            {
                errMsg = E.Message;
            }

            if (string.Compare(errMsg, "", false) != 0)
            {
                // A failed cache rollback is retried once; a successful retry clears the message,
                // so only a repeated failure is reported.
                try
                {
                    errMsg = "";
                    CCO.Cache.RollBackAllServerCaches();
                }
                catch (Exception E)
                {
                    errMsg = E.Message;
                }
            }

            try
            {
                // The database rollback runs even when the cache rollback failed twice; its
                // message is appended after a blank line.
                CCO.DB.RollbackDBTransactions();
            }
            catch (Exception E)
            {
                errMsg = errMsg + "\r\n\r\n" + E.Message;
            }

            if (string.Compare(errMsg, "", false) != 0)
            {
                // Messages from both stages are raised together as one general server fault, only
                // after every step has been attempted.
                throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, errMsg);
            }
        }
        #endregion

        internal void SendRequestToVaultServer(string inVaultServerUrl, string inXml, string soapAction, XmlDocument outDom)
        {
            SendRequestToVaultServer(inVaultServerUrl, inXml, soapAction, outDom, null, null, true, -1);
        }

        internal void SendRequestToVaultServer(string inVaultServerUrl, string inXml, string soapAction, XmlDocument outDom, string userName, string pwd, bool doRollback, int timeout)
        {
            string vaultUrl = null;
            // Placeholders in the vault URL are expanded with operating-parameter overrides
            // (forServer true) before the request is created.
            vaultUrl = TransformUrl(inVaultServerUrl, CCO.ContextII.ServerVariables, true);

            // A request object is built only when none is held, and the credential lookup happens
            // only on that path.
            if (_wReq == null)
            {
                Uri requestUri = new Uri(vaultUrl);
                ICookieContainerProvider containerProvider = CookieContainerProviderFactory.GetPerInstanceCookieContainerProvider();
                // The caller's incoming cookies are copied into a per-instance cookie container so
                // the vault request carries them along.
                containerProvider.CookieContainer.Add(requestUri, HttpUtilities.GetCookieCollectionFromRequest(CCO.Request, false));
                _wReq = (HttpWebRequest)ApplicationRequestProvider.Instance.GetWebRequest(requestUri, containerProvider);
                
                // A missing user name or password means the vault admin login is used, with its
                // stored password column read from the user table by login name.
                if (userName == null || pwd == null)
                {
                    userName = "vadmin";

                    InnovatorDatabase cnn = InnDatabase;
                    string sql = "SELECT password FROM " + InnDatabase.GetTableName("USER") + "WHERE login_name=@vadmin";
                    InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
                    parameters.Add("@vadmin", InnovatorDataType.string_, "vadmin");
                    InnovatorDataSet passwordDs = cnn.ExecuteSelectCommand(sql, parameters, DbAccessSecurityLevel.Md5ReadEnabled);
                    // No matching user row aborts with a fault before anything is sent to the
                    // vault.
                    if (passwordDs.Eof) throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, "There is no Vault Admin user");

                    _internalVadminP = Conversions.ToString(passwordDs["password"]);
                    pwd = _internalVadminP;
                }
            }

            CCO.Logger.debuglog("SendRequestToVaultServer[" + soapAction + "]", vaultUrl);

            UTF8Encoding encodingUTF8 = new UTF8Encoding();
            // The XML declaration is prepended and the body encoded as UTF-8; ContentLength is the
            // byte count, so multi-byte characters are counted correctly.
            string sOut = "<?xml version='1.0' encoding='utf-8' ?>" + inXml;
            byte[] bytes = encodingUTF8.GetBytes(sOut);
            _wReq.Method = "POST";
            _wReq.ContentLength = bytes.Length;
            _wReq.ContentType = "text/xml";
            _wReq.KeepAlive = false;

            // Non-positive timeouts, including the -1 passed by the short overload, keep the
            // request's default timeout.
            if (timeout > 0)
            {
                _wReq.Timeout = timeout;
            }

            // The SOAP action, the credentials and the URL-encoded database name travel as custom
            // request headers.
            _wReq.Headers.Add("SOAPAction", soapAction);
            _wReq.Headers.Add("AUTHUSER", userName);
            _wReq.Headers.Add("AUTHPASSWORD", pwd);
            _wReq.Headers.Add("DATABASE", HttpUtility.UrlEncode(CCO.DB.DatabaseName));

            Stream reqStream = null;
            try
            {
                reqStream = _wReq.GetRequestStream();
                reqStream.Write(bytes, 0, bytes.Length);
            }
            catch (Exception E)
            {
                // Dropping the request makes the next call rebuild it and look up credentials
                // again.
                _wReq = null;
                // doRollback chooses between rolling back caches and transactions before throwing,
                // and throwing the same message without any rollback.
                if (doRollback)
                {
                    RollbackTransactionsAndThrowException(string.Concat("SendRequestToVaultServer: ", E.Message));
                }
                else
                {
                    throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, "SendRequestToVaultServer: " + E.Message);
                }
            }
            finally
            {
                if (reqStream != null)
                {
                    // The request stream is closed in every case so the request can move on to its
                    // response.
                    reqStream.Close();
                }
            }

            StreamReader sr = null;
            string resText = null;
            WebResponse resp = null;
            try
            {
                // GetResponse sends the request and waits for the vault's answer; the whole body
                // is read as text before parsing.
                resp = _wReq.GetResponse();
                sr = new StreamReader(resp.GetResponseStream());
                resText = sr.ReadToEnd();
            }
            catch (Exception E)
            {
                // A failed response also discards the request object, with the same rollback
                // choice as a failed write.
                _wReq = null;
                if (doRollback)
                {
                    RollbackTransactionsAndThrowException("SendRequestToVaultServer: " + E.Message);
                }
                else
                {
                    throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, "SendRequestToVaultServer: " + E.Message);
                }
            }
            finally
            {
                if (sr != null)
                {
                    // Reader and response are both closed whether or not reading succeeded.
                    sr.Close();
                }

                if (resp != null)
                {
                    resp.Close();
                }
            }

            try
            {
                // The response must be well-formed XML; it replaces outDom's content, and parse
                // failures are reported with the parser's message, with or without rollback as
                // requested.
                outDom.LoadXml(resText);
            }
            catch (XmlException E)
            {
                if (doRollback)
                {
                    RollbackTransactionsAndThrowException("SendRequestToVaultServer: Invalid response from Vault Server (" + E.Message + ")");
                }
                else
                {
                    throw new InnovatorServerException(FaultCodes.Aras_GeneralServerFault, "SendRequestToVaultServer: Invalid response from Vault Server (" + E.Message + ")");
                }
            }
            finally
            {
                // Runs after parsing whether it succeeded or not, so a request that has produced a
                // response is not reused.
                _wReq = null;
            }
        }

        /// <summary>
        /// Checks a property value against the property's Pattern, ignoring case and letting '.'
        /// match newlines; a null value is tested as the empty string. It returns true when there
        /// is no pattern or the value matches and throws PatternMismatchException otherwise, so it
        /// never returns false.
        /// </summary>
        internal static bool TestForPatternMistmatch(IErrorLookup errorLookup, ItemTypeInfo itemType, PropertyInfo propInfo, string propValue)
        {
            if (propValue == null)
            {
                propValue = "";
            }

            string pattern = propInfo.Pattern;
            if (string.IsNullOrEmpty(pattern))
            {
                return true;
            }

            // The pattern is used as written, so it matches anywhere in the value unless it
            // carries its own ^ and $ anchors.
            Regex regex = new Regex(pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            if (!regex.IsMatch(propValue))
            {
                // The exception carries the localized mismatch message plus failure details naming
                // the item type, the property and the rejected value.
                throw new PatternMismatchException(errorLookup.Lookup("UpdateItemEx_PropertyPatternMismatch", propValue, "'" + propInfo.Name + "'", regex.ToString()), new FailedItemDetails(itemType.Name, CriteriaType.Name, propValue, new FailedPropertyDetails(propInfo, propValue), null), null);
            }

            return true;
        }

        /// <summary>
        /// Validates that a string is a sequence of '.class { name: value; ... }' blocks separated
        /// only by spaces and tabs; null gives false, and the empty string passes because every
        /// block is optional.
        /// </summary>
        internal static bool TestCss(string css)
        {
            bool TestCssReturn = false;
            if (css == null)
            {
                TestCssReturn = false;
                return TestCssReturn;
            }
            //~ Stylesheet format:                                      ~ 
            //~ <stylesheet> ::= <style>*                                ~ 
            //~ <style>      ::= [ <class-style> | <property-style> ]+   ~ 
            //~ <class-style>::= <class-selector> "{" <simple-style> "}" ~ 

            Regex strTestCssregex = new Regex("^[ \\t]*(\\.[^ \\t\\{\\};\\.]+[ \\t]*\\{[ \\t]*([^ \\t\\{\\};:\\.]+[ \\t]*:[ \\t]*[^ \\t\\{\\};:\\.]+[ \\t]*;[ \\t]*)*([^ \\t\\{\\};:\\.]+[ \\t]*:[ \\t]*[^ \\t\\{\\};:\\.]+[ \\t]*)?\\}[ \\t]*)*$");
            // '.a { color: red; }' passes, and so does '.a {color:red}' since the last declaration
            // may omit its ';'; a selector containing a second dot, such as '.a.b {...}', fails.
            TestCssReturn = strTestCssregex.IsMatch(css);
            return TestCssReturn;
        }

        /// <summary>
        /// Returns css untouched when it fails TestCss or has no '.propName {' block; otherwise it
        /// rebuilds css from the pieces of the first matching block, stores the result back through
        /// the ref parameter and returns it.
        /// </summary>
        internal static string RemovePropertyStyle(ref string css, string propName, string styleName)
        {
            string RemovePropertyStyleReturn = null;
            if (!TestCss(css))
            {
                RemovePropertyStyleReturn = css;
                return RemovePropertyStyleReturn;
            }

            // Group 1 runs up to and including the '{' of the first '.propName' block, group 2 is
            // its body and group 3 the rest of the text.
            Regex regex = new Regex("(.*?\\." + propName + "[ \\t]*\\{)(.*?)(\\}.*)");
            MatchCollection matches = regex.Matches(css);
            if (matches.Count == 0)
            {
                RemovePropertyStyleReturn = css;
                return RemovePropertyStyleReturn;
            }
            Group tailGroup = matches[0].Groups[0];
            Group tailMatch = matches[0].Groups[2];
            Group headGroup = matches[0].Groups[1];

            regex = new Regex("(.*?)(?:^| |\\t|;)" + styleName + "[ \\t]*:[ \\t]*.+?[ \\t]*(?:;|$)(.*)");
            string headGroupValue = regex.Replace(headGroup.ToString(), "$1$2");

            css = tailGroup.ToString() + headGroupValue + tailMatch.ToString();
            return css;
        }

        private string GetRevisionsStr(ItemTypeInfo ct)
        {
            // Returns null when the item type has no revisions sequence; otherwise the cached
            // space-separated revision list for it.
            string revisions = ct.Revisions;
            if (string.IsNullOrEmpty(revisions)) return null;
            string rev = CCO.Cache.GetRevisionValue(revisions);
            if (rev == null)
            {
                // A sequence name with no cached value throws RevisionValueNotFoundException,
                // which GetNextRevisionOrValidateCurrent turns into a failed-revision fault.
                throw ServerExceptionFactory.Create(CCO.ErrorLookup, typeof(RevisionValueNotFoundException));
            }
            return rev;
        }

        internal string ValidateRevision(ItemTypeInfo itemType, string revision)
        {
            // Validate mode returns the revision unchanged when it is in the list and throws
            // otherwise.
            return GetNextRevisionOrValidateCurrent(itemType, revision, true);
        }

        internal string GetFirstRevision(ItemTypeInfo itemType)
        {
            // Passing null as the current revision yields the first entry of the list.
            return GetNextRevision(itemType, null);
        }

        internal string GetNextRevision(ItemTypeInfo itemType, string currentRevision)
        {
            return GetNextRevisionOrValidateCurrent(itemType, currentRevision, false);
        }

        /// <summary>
        /// Works on the item type's space-separated revision list. With list 'A B C': no current
        /// revision returns 'A', 'B' returns 'C', and 'C' or an unknown value throws the
        /// revisions-exceeded fault. In validate mode 'B' is returned as is and an unknown value
        /// throws the invalid-revision fault. An item type without revisions yields the empty
        /// string in both modes.
        /// </summary>
        internal string GetNextRevisionOrValidateCurrent(ItemTypeInfo itemType, string currentRevision, bool doValidateOnly)
        {
            string revision = null;
            // outDom only carries the fault detail that is wrapped into the thrown exception;
            // nothing here is returned through it.
            XmlDocument outDom = XML.CreateNewXMLDocument();

            try
            {
                revision = GetRevisionsStr(itemType);
                if (String.IsNullOrEmpty(revision)) return "";
            }
            catch (RevisionValueNotFoundException)
            {
                string revSource = itemType.Revisions;
                string sErrorDetail = CCO.ErrorLookup.Lookup("GetRevision_FailedGetRevision", revSource, itemType.Name);
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, sErrorDetail);
                throw new InnovatorServerException(outDom);
            }

            string[] revisions = VB.Strings.Split(revision, " ", -1, VB.CompareMethod.Binary);
            // An empty current value returns the first revision even in validate mode, since this
            // check comes before the mode is consulted.
            if (currentRevision == null || currentRevision.Length == 0) return revisions[0];

            long upperBound = VB.Information.UBound(revisions, 1);
            long idxRevision = 0;
            // The search is case-sensitive and leaves idxRevision at upperBound + 1 when no entry
            // matches.
            for (idxRevision = 0; idxRevision <= upperBound; idxRevision++)
            {
                if (string.Compare(revisions[idxRevision], currentRevision, false) == 0) break;
            }

            if (doValidateOnly)
            {
                if (idxRevision == upperBound + 1)
                {
                    string sErrorDetail = CCO.ErrorLookup.Lookup("GetRevision_InternalErrorMajorRevInvalid", currentRevision, itemType.Name);
                    XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, sErrorDetail);
                    throw new InnovatorServerException(outDom);
                }
                else
                {
                    return currentRevision;
                }
            }

            // Only an index below the last one has a successor; a match on the last entry and a
            // miss both fall through to the exceeded fault.
            if (idxRevision < upperBound)
            {
                return revisions[idxRevision + 1];
            }

            string sErrStr = CCO.ErrorLookup.Lookup("VersionItem_RevisionsExceeded");
            XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, sErrStr);
            throw new InnovatorServerException(outDom);
        }

        internal static string ServerMapPath(string str)
        {
            // Resolves against the application domain's base directory; as with Path.Combine, an
            // absolute str replaces the base entirely.
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, str);
        }

        /// <summary>
        /// Unlike ServerMapPath this maps an application-relative virtual path through the ASP.NET
        /// hosting environment, so it depends on running inside a hosted application.
        /// </summary>
        internal static string HostingMapPath(string relPath)
        {
            //inside ServerSideModules all requests mast be passed to IIS
            return HostingEnvironment.MapPath("~/" + relPath);
        }

        internal static string HtmlEncode(string inString)
        {
            return HttpUtility.HtmlEncode(inString);
        }

        internal static string ServerMashineName()
        {
            // Reads COMPUTERNAME from the process environment; the result is null where that
            // variable is not set.
            return Environment.GetEnvironmentVariable("COMPUTERNAME");
        }


        #region log methods
        public string GetLogsFolderPath()
        {
            // Asks the application for this session's temp folder, passing 'temp' under the base
            // directory as the second argument, and creates the folder if it is missing.
            string folderPath = InnovatorApplication.GetTempFolder(CCO.SessionII, ServerMapPath("temp"));
            CreateFolder(folderPath);
            return folderPath;
        }

        public void WriteDebug(string debugFile, string text)
        {
            // Appends a timestamped block to <debugFile>.log in the logs folder; a failed write
            // rolls back caches and transactions and throws through SaveTextData.
            string filePath = GetLogsFolderPath() + Conversions.ToString(Path.DirectorySeparatorChar);
            filePath = filePath + debugFile + ".log";

            SaveTextData(filePath, "\r\n" + Conversions.ToString(VB.DateAndTime.Now) + " :\r\n" + text + "\r\n", true);
        }
        #endregion log methods

        #region meta data general

        /// <summary>
        /// Maps a property data type to the form field type used by FormFromItemType. Number,
        /// string and sequence types longer than 64 become 'textarea' (stored length 128), the rest
        /// 'text' (stored length 32); comparisons are case-sensitive and unknown types fall back to
        /// 'text'.
        /// </summary>
        private string GetFieldType4DataType(string propertyId, string dataType, long storedLength)
        {
            string ret_val = "text";
            if (string.Compare(dataType, "string", false) == 0 || string.Compare(dataType, "integer", false) == 0 || string.Compare(dataType, "float", false) == 0 || string.Compare(dataType, "decimal", false) == 0 || string.Compare(dataType, "sequence", false) == 0)
            {
                if (storedLength > 64L)
                {
                    ret_val = "textarea";
                }
                else
                {
                    ret_val = "text";
                }
            }
            else if (string.Compare(dataType, "ml_string", false) == 0)
            {
                ret_val = "ml_string";
            }
            else if (string.Compare(dataType, "list", false) == 0 || string.Compare(dataType, "color list", false) == 0 || string.Compare(dataType, "filter list", false) == 0)
            {
                ret_val = "dropdown";
            }
            else if (string.Compare(dataType, "mv_list", false) == 0)
            {
                ret_val = "listbox multi select";
            }
            else if (string.Compare(dataType, "formatted text", false) == 0)
            {
                ret_val = "formatted text";
            }
            else if (string.Compare(dataType, "boolean", false) == 0)
            {
                ret_val = "checkbox";
            }
            else if (string.Compare(dataType, "date", false) == 0)
            {
                ret_val = "date";
            }
            else if (string.Compare(dataType, "md5", false) == 0)
            {
                ret_val = "password";
            }
            else if (string.Compare(dataType, "text", false) == 0)
            {
                ret_val = "textarea";
            }
            else if (string.Compare(dataType, "HTML", false) == 0)
            {
                ret_val = "html";
            }
            else if (string.Compare(dataType, "item", false) == 0)
            {
                ret_val = "item";
            }
            else if (string.Compare(dataType, "color", false) == 0)
            {
                ret_val = "color";
            }
            else if (string.Compare(dataType, "image", false) == 0)
            {
                ret_val = "image";
            }
            else if (string.Compare(dataType, "federated", false) == 0)
            {
                ret_val = "text";
            }
            else if (string.Compare(dataType, "foreign", false) == 0)
            {
                //~ Get the source property's DataType and StoredLength 
                InnovatorDatabase cnn = CCO.DB.InnDatabase;
                string sqlSel1 = " SELECT a.id id, a.data_type data_type, a.stored_length stored_length " + " FROM " + cnn.GetTableName("Property") + " a, " + cnn.GetTableName("Property") + " b " + " WHERE a.id=b.foreign_property AND b.id=@property_id";
                InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
                parameters.Add("@property_id", InnovatorDataType.item_, propertyId);
                // The join picks the property that the foreign property points to through
                // foreign_property.
                InnovatorDataSet propDefRs = cnn.ExecuteSelectCommand(sqlSel1, parameters);
                if (!propDefRs.Eof)
                {
                    propertyId = Conversions.ToString(propDefRs["id"]);
                    dataType = Conversions.ToString(propDefRs["data_type"]);
                    storedLength = Conversions.ToLong(propDefRs["stored_length", 0]);
                    // The recursion follows a chain of foreign properties to its end; when no
                    // source row is found the result stays 'text'.
                    ret_val = GetFieldType4DataType(propertyId, dataType, storedLength);
                }
            }

            return ret_val;
        }
        #endregion meta data general

        #region IOM support methods - new functions since IOM 3.0

        /// <summary>
        /// Creates a View linking an item type to a new Form for the World identity, with one Field
        /// per visible property without a class_path plus an item_info HTML field, all added in one
        /// AddItemEx call. The request needs ItemTypeId or ItemTypeName; FormName and FormId are
        /// optional, a missing FormId gets a new id, and ViewType defaults to 'default'. On success
        /// the item type's cache entry is cleared and the form is returned, fully when doGetItem
        /// allows it or as a bare Item stub otherwise.
        /// </summary>
        internal void FormFromItemType(XmlDocument inDom, XmlDocument outDom)
        {
            XmlElement elem = (XmlElement)inDom.SelectSingleNode("/FormFromItemType");
            if (elem == null)
            {
                string errorDetail = CCO.ErrorLookup.Lookup("FormFromItemType_InternalErrorMalformedXML");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, errorDetail);
                return;
            }

            string formName = GetItemProperty(elem, "FormName");
            string sItemtypeId = GetItemProperty(elem, "ItemTypeId");
            string itemtypeName = GetItemProperty(elem, "ItemTypeName");
            string viewType = GetItemProperty(elem, "ViewType");

            // At least one of ItemTypeId and ItemTypeName must be given; with both empty a
            // malformed-XML fault is returned.
            if (string.Compare(sItemtypeId, "", false) == 0 && string.Compare(itemtypeName, "", false) == 0)
            {
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, CCO.ErrorLookup.Lookup("FormFromItemType_InternalErrorMalformedXML"));
                return;
            }

            if (string.Compare(viewType, "", false) == 0)
            {
                viewType = "default";
            }

            ItemTypeInfo itemType;
            if (string.Compare(sItemtypeId, "", false) == 0)
            {
                // A name lookup also supplies the id; an id given directly is passed through
                // DB.EscapeString before being placed in the AML and used as a query parameter.
                itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, itemtypeName);
                sItemtypeId = itemType.Id;
            }
            else
            {
                sItemtypeId = DB.EscapeString(sItemtypeId);
            }

            string worldId = SysIdentities.World;

            // The view always gets a new id, while the form id comes from the request when it is
            // supplied, which lets RebuildViewInternal know the new form's id in advance.
            string sViewId = CCO.Utilities.NewId();
            string fViewId = GetItemProperty(elem, "FormId");
            if (string.Compare(fViewId, string.Empty, false) == 0)
            {
                fViewId = CCO.Utilities.NewId();
            }

            string addViewReq =     "<Item type='View' id='" + sViewId + "' action='add' doGetItem='0'>" +
                                        "<source_id>" + sItemtypeId + "</source_id>" +
                                        "<role>" + worldId + "</role>" +
                                        "<type>" + viewType + "</type>" +
                                        "<related_id>" +
                                            "<Item type='Form' id='" + fViewId + "' action='add' doGetItem='0'>" +
                                                "<name>" + formName + "</name>" +
                                                "<stylesheet>../styles/default.css</stylesheet>" +
                                                "<Relationships>" +
                                                    "<Item type='Body' action='add' doGetItem='0'>" +
                                                        "<bg_color>#FFFFFF</bg_color><margin_width>0</margin_width><margin_height>0</margin_height>" +
                                                        "<Relationships />" +
                                                    "</Item>" +
                                                "</Relationships>" +
                                            "</Item>" +
                                        "</related_id></Item>";

            XmlDocument da = CreateXMLDocument();
            XmlDocument resDom = CreateXMLDocument();

            da.LoadXml(addViewReq);
            // The Body relationship starts empty; each generated Field is appended to its
            // Relationships node as properties are read.
            XmlNode dssNode = da.SelectSingleNode("/Item/related_id/Item/Relationships/Item[@type='Body']/Relationships");
            //~ 
            //~ Add properties 
            //~ 
            InnovatorDatabase cnn = CCO.DB.InnDatabase;

            StringBuilder sqlTerm2 = new StringBuilder();
            LanguagesList langs = CCO.Cache.GetLanguagesListFromCache();
            int i = 0;
            // For each language the label column with that language's suffix is selected, wrapped
            // in the null-replacement function from sqlNull so a missing label falls back to
            // pt.name, and aliased label_<code>.
            if (langs.Length > 0)
            {
                for (i = 0; i <= langs.Length - 1; i++)
                {
                    sqlTerm2.AppendFormat("{0}(pt.label{1}, pt.name) label_{2}, ", cnn.sqlNull(), langs[i].Suffix, langs[i].Code);
                }
            }

            string sqlSel1 = "SELECT pt.id id, pt.name name, pt.data_type data_type, pt.data_source data_source, {0}(pt.stored_length, 1) stored_length, "
                + "{1}{0}(pt.sort_order, 128) sort_order FROM {2} pt, {3} it "
                + "WHERE it.id=pt.source_id AND it.id={4} AND pt.class_path IS NULL AND {0}(pt.is_hidden,'0')=@is_hidden ORDER BY pt.sort_order, pt.name";

            // Only properties with no class_path and is_hidden '0' (null counted as '0') are
            // selected, ordered by sort_order then name; stored_length defaults to 1 and the
            // selected sort_order to 128 when null.
            sqlSel1 = string.Format(CultureInfo.InvariantCulture, sqlSel1, cnn.sqlNull(), sqlTerm2.ToString(), cnn.GetTableName("Property"), cnn.GetTableName("ItemType"), "@parent_it_id");
            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@parent_it_id", InnovatorDataType.item_, sItemtypeId);
            parameters.Add("@is_hidden", InnovatorDataType.boolean_, "0");
            InnovatorDataSet propDefRs = cnn.ExecuteSelectCommand(sqlSel1, parameters);

            string flds1;
            // y is the vertical position in pixels of the next field; every generated field sits
            // at x 190.
            long y = 10;
            while (!propDefRs.Eof)
            {
                string propertyId = Conversions.ToString(propDefRs["id"]);
                string propertyName = Conversions.ToString(propDefRs["name"]);
                string propertyType = Conversions.ToString(propDefRs["data_type"]);
                string dataSource = Conversions.ToString(propDefRs["data_source", ""]);
                long storedLength = Conversions.ToLong(propDefRs["stored_length", 0]);
                int sortOrder = Conversions.ToInteger(propDefRs["sort_order"]);


                // The related_id property never gets a field.
                if (!string.Equals(propertyName, "related_id", StringComparison.Ordinal))
                {
                    string ft = GetFieldType4DataType(propertyId, propertyType, storedLength);

                    // A string property named classification becomes a class-structure field, and
                    // an item property whose data source is the File item type becomes a file
                    // field.
                    if (string.Compare(propertyType, "string", false) == 0 && string.Compare(propertyName, "classification", false) == 0)
                    {
                        ft = "class structure";
                    }
                    else if (string.Compare(propertyType, "item", false) == 0 && string.Compare(dataSource, string.Empty, false) != 0)
                    {
                        ItemTypeInfo itemTypeInfo = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "File");
                        if (string.Compare(itemTypeInfo.Id, dataSource, false) == 0)
                        {
                            ft = "file item";
                        }
                    }

                    // The property's sort order doubles as the field's tab index.
                    flds1 = NewField(propertyName, ft, 190, y, propertyId, sortOrder);
                    sqlTerm2 = new StringBuilder();
                    if (langs.Length > 0)
                    {
                        // The Field item type's property list decides which translated label
                        // elements exist; resDom is reset to an empty Item to host them while they
                        // are built.
                        ItemTypeInfo fieldItemtypeObj = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "Field");
                        PropertiesList fieldPropertiesList = fieldItemtypeObj.GetProperties(CCO.Cache);

                        resDom.LoadXml("<Item/>");

                        for (int idx = 0; idx <= fieldPropertiesList.Count - 1; idx++)
                        {
                            PropertyInfo fieldPropTypeObj = fieldPropertiesList[idx];
                            // Each translated 'label' property receives the matching
                            // label_<lang_code> column, so the field carries a label for every
                            // language in the list.
                            if (fieldPropTypeObj.Is_translation && (string.Compare(fieldPropTypeObj.Ml_prop_name, "label", false) == 0))
                            {
                                XmlElement fieldPropTypeXml = fieldPropTypeObj.XmlElement(resDom.DocumentElement, false);
                                fieldPropTypeXml.InnerText = Conversions.ToString(propDefRs["label_" + fieldPropTypeObj.Lang_code]);
                                sqlTerm2.Append(fieldPropTypeXml.OuterXml);
                            }

                        }
                    }

                    flds1 = flds1 + sqlTerm2.ToString();
                    flds1 = flds1 + "<display_length_unit>px</display_length_unit>";
                    // Only plain text fields get a width: integers get 44 px, stored lengths 33 to
                    // 64 use that length in pixels, and other text fields keep the form default.
                    if (string.Compare(ft, "text", false) == 0)
                    {
                        if (string.Compare(propertyType, "integer", false) == 0)
                        {
                            flds1 = flds1 + "<display_length>44</display_length>";
                        }
                        else if ((storedLength > 32) && (storedLength <= 64))
                        {
                            flds1 = flds1 + "<display_length>" + Conversions.ToString(storedLength) + "</display_length>";
                        }
                    }
                    flds1 = "<Item type='Field' action='add' doGetItem='0'>" + flds1 + "</Item>";

                    resDom.LoadXml(flds1);
                    // Each field is parsed on its own and imported into the request document under
                    // the Body's relationships.
                    dssNode.AppendChild(da.ImportNode(resDom.DocumentElement, true));
                    // Spacing: each field adds 40 px, formatted text 10 more and textarea 35 more,
                    // so after a textarea at y 10 the next field starts at y 85.
                    y = y + 40;

                    if (string.Compare(ft, "formatted text", false) == 0)
                    {
                        y = y + 10;
                    }
                    else if (string.Compare(ft, "textarea", false) == 0)
                    {
                        y = y + 35;
                    }

                }
                propDefRs.MoveNext();
            }

            // The trailing item_info field sits at 0,0 and fills its span on page load by calling
            // the client's uiGetItemInfoTable with the form's item type.
            flds1 = "<Item type='Field' action='add' doGetItem='0'>" +
                        "<display_length_unit>px</display_length_unit>" +
                        "<name>item_info</name>" +
                        "<field_type>html</field_type>" +
                        "<is_visible>1</is_visible>" +
                        "<x>0</x>" +
                        "<y>0</y>" +
                        "<tab_stop>0</tab_stop>" +
                        "<listbox_size></listbox_size>" +
                        "<html_code><![CDATA[" +
                        "<span id='ITEM_INFO_INTERNAL_SPAN'/>\r\n" +
                        "<script>\r\n" +
                        "  populate_ITEM_INFO_INTERNAL_SPAN = function()\r\n" +
                        "  {\r\n" +
                        "    document.getElementById('ITEM_INFO_INTERNAL_SPAN').innerHTML = aras.uiGetItemInfoTable(document.itemType);\r\n" +
                        "  }\r\n" +
                        "  window.addEventListener('load', populate_ITEM_INFO_INTERNAL_SPAN);\r\n" +
                        "</script>" +
                        "]]></html_code>" +
                    "</Item>";

            resDom.LoadXml(flds1);
            dssNode.AppendChild(da.ImportNode(resDom.DocumentElement, true));

            // The whole View, Form, Body and Field tree is added in one call; any fault stops
            // here, before the cache entry is cleared.
            CCO.AddItem.AddItemEx(da, outDom, "ItemType");

            if (XML.HasAnyFault(outDom))
            {
                return;
            }

            //~ Clear the cache for the item type 
            CCO.Cache.ClearCachedItemInternal("ItemType", sItemtypeId);

            //~ Return the added item 
            if (XML.GetDoGetItemFlag(elem))
            {
                //~ formulate the get XML 
                flds1 = "<Item type='Form' id='" + fViewId + "' action='get' levels='0' />";
                da.LoadXml(flds1);
                //rely on the calling function to output the results 
                CCO.GetItem.GetItemInternal(da, outDom);
                // When the follow-up get reports a fault that HasZeroFault recognizes, its code is
                // replaced with the general server fault.
                if (XML.HasAnyFault(outDom))
                {
                    if (XML.HasZeroFault(outDom))
                    {
                        XML.SetFaultCode(outDom, FaultCodes.Aras_GeneralServerFault);
                    }
                }
            }
            else
            {
                // Without doGetItem only a Form stub carrying the new form id is returned.
                XmlElement formNode = CCProxy.MakeBordersInternal(outDom);

                XmlElement itemElemResp = outDom.CreateElement("Item");
                itemElemResp.SetAttribute("type", "Form");
                itemElemResp.SetAttribute("id", fViewId);
                formNode.AppendChild(itemElemResp);
            }
        }

        /// <summary>
        /// Returns the inner XML of a Field item with fixed label, font and border styling; name,
        /// type, tab index, position and source property id vary per call, and some field types get
        /// extra sizing such as textarea columns and rows or fixed grid heights.
        /// </summary>
        private static string NewField(string name, string fieldType, long x, long y, string sourceId, int tabIndex)
        {
            StringBuilder ret = new StringBuilder();
            // The invariant culture keeps numbers free of locale-specific digit grouping inside
            // the XML.
            ret.AppendFormat(CultureInfo.InvariantCulture, "<name>{0}</name><field_type>{1}</field_type><label_position>top</label_position>"
                                            + "<is_visible>1</is_visible><tab_index>{2}</tab_index><x>{3}</x><y>{4}</y>"
                                            + "<border_width>0</border_width><font_family>arial, helvetica, sans-serif</font_family>"
                                            + "<font_size>8pt</font_size><font_weight>bold</font_weight><font_align>right</font_align>"
                                            + "<font_color>#000000</font_color><propertytype_id>{5}</propertytype_id>"
                       , name, fieldType, tabIndex, x, y, sourceId);

            if (string.Compare(fieldType, "textarea", false) == 0)
            {
                ret.Append("<textarea_cols>350</textarea_cols><textarea_rows>50</textarea_rows>");
            }
            else if (string.Compare(fieldType, "menubar", false) == 0)
            {
                ret.Append("<height>26</height>");
            }
            else if (string.Compare(fieldType, "toolbar", false) == 0)
            {
                ret.Append("<height>26</height>");
            }
            else if (string.Compare(fieldType, "tabbar", false) == 0)
            {
                ret.Append("<height>25</height>");
            }
            else if (string.Compare(fieldType, "tree", false) == 0)
            {
                ret.Append("<width>200</width><height>400</height>");
            }
            else if (string.Compare(fieldType, "treegrid", false) == 0)
            {
                ret.Append("<height>200</height>");
            }
            else if (string.Compare(fieldType, "grid", false) == 0)
            {
                ret.Append("<height>200</height>");
            }
            else if (string.Compare(fieldType, "listbox multi select", false) == 0)
            {
                ret.Append("<list_no_blank>1</list_no_blank>");
            }

            return ret.ToString();
        }

        internal void GetItemTypeByFormId(XmlDocument itemDom, XmlDocument responseDom)
        {
            XmlElement item = CCO.XML.GetNotNullRequestItem(itemDom);
            // The request's id is the form id; GetNotEmptyId rejects a request without one.
            string sViewId = CCO.XML.GetNotEmptyId(item);

            // Finds, with permission checks, the View rows whose related_id is that form and reads
            // their source_id.
            InnovatorDataSet foundedDs = DB.GetItemInfoFromDatabaseWithPermissionsCheck(CCO.DB.InnDatabase, CCO.Cache, CCO.Variables, CCO.ErrorLookup 
                                                , CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "View")
                                                , new string[] { "source_id" }
                                                , new ItemCriteria(CCO.ErrorLookup, "related_id", new string[] { sViewId }));

            XmlElement resultNode = XML.MakeBordersImplementation(responseDom);
            resultNode = (XmlElement)resultNode.AppendChild(responseDom.CreateElement("Item"));
            resultNode.SetAttribute("type", "ItemType");
            // The first column of the first row, source_id, becomes the id of the returned
            // ItemType stub.
            resultNode.SetAttribute("id", Conversions.ToString(foundedDs[0]));

        }

        internal void CloneForm(ref XmlDocument inDom, ref XmlDocument outDom)
        {
            // The first Item of type Form anywhere in the request is the one to clone; a missing
            // Form or newFormName attribute ends in a fault.
            XmlElement form = (XmlElement)inDom.SelectSingleNode("//" + "Item" + "[@" + "type" + "='" + "Form" + "']");
            string internalErrorDetail;

            if (form == null)
            {
                internalErrorDetail = CCO.ErrorLookup.Lookup("CloneForm_InternalError");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, internalErrorDetail, "Utilities: CloneForm: Form is not found in the request");
                return;
            }
            string newFormName = "";
            if (form.HasAttribute("newFormName"))
            {
                newFormName = form.GetAttribute("newFormName");
            }
            if (String.Compare(newFormName, "", false) == 0)
            {
                string sResult = CCO.ErrorLookup.Lookup("CloneForm_NewFormNameNotSpecified");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, sResult);
                return;
            }

            // The copy is made by CopyItem2Internal with the original request; any copy fault is
            // left in outDom.
            CCO.ExportImport.CopyItem2Internal(inDom, outDom);
            if (XML.HasAnyFault(outDom))
            {
                return;
            }

            // The Form element is looked up again in the copy result, not in the request, so the
            // rename applies to the new copy.
            form = (XmlElement)outDom.SelectSingleNode("//" + "Item" + "[@" + "type" + "='" + "Form" + "']");
            if (form == null)
            {
                internalErrorDetail = CCO.ErrorLookup.Lookup("CloneForm_InternalError");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, internalErrorDetail, "Utilitites: CloneForm: Form is not found in the result of Copy");
                return;
            }

            // The copy is re-applied as an update whose only change is the new name.
            form.SetAttribute("action", "update");
            XML.SetItemProperty(form, "name", newFormName);

            XmlDocument finDom = CreateXMLDocument();

            CCO.ApplyItem.ApplyItem_Internal(outDom, finDom);
            XmlDocument tempDom = finDom;
            // Reloading outDom from finDom swaps its content while the caller keeps the same
            // document reference.
            outDom.LoadXml(tempDom.DocumentElement.OuterXml);
        }


        /// <summary>
        /// Runs an update package at most once per update number: it validates Number, Name,
        /// Generation and the Update/Body/Data tags, refuses numbers already in applied_updates,
        /// runs the body and then records an 'Applied Updates' item. Each stage writes logs named
        /// &lt;Name&gt;_full, &lt;Name&gt;_brief and &lt;Name&gt;_error in the logs folder.
        /// </summary>
        internal void ApplyUpdate(XmlDocument inDom, XmlDocument outDom)
        {
            XmlNode upd = CCO.XML.GetNotNullRequestItem(inDom);

            // Number is read with GetNodeElement, while Name and Generation use GetItemProperty.
            string updNumber = XML.GetNodeElement(upd, "Number");
            string internalErrorDetail;

            if (string.IsNullOrEmpty(updNumber))
            {
                internalErrorDetail = CCO.ErrorLookup.Lookup("ApplyUpdate_UpdateNumberEmpty");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, internalErrorDetail);
                return;
            }

            string updName = GetItemProperty(upd, "Name");
            if (string.IsNullOrEmpty(updName))
            {
                internalErrorDetail = CCO.ErrorLookup.Lookup("ApplyUpdate_UpdateNameEmpty");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, internalErrorDetail);
                return;
            }

            string updGeneration = GetItemProperty(upd, "Generation");
            if (string.IsNullOrEmpty(updGeneration))
            {
                internalErrorDetail = CCO.ErrorLookup.Lookup("ApplyUpdate_UpdateGenerationEmpty");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, internalErrorDetail);
                return;
            }

            XmlNode upb = upd.SelectSingleNode("Update");
            if (upb == null)
            {
                internalErrorDetail = CCO.ErrorLookup.Lookup("ApplyUpdate_InternalError");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, internalErrorDetail, "Utilities: ApplyUpdate: Tag <Update> not found");
                return;
            }

            XmlNode upbody = upb.SelectSingleNode("Body");
            if (upbody == null)
            {
                internalErrorDetail = CCO.ErrorLookup.Lookup("ApplyUpdate_InternalError");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, internalErrorDetail, "Utilities: ApplyUpdate: Tag <Body> not found");
                return;
            }

            string body = upbody.InnerText;
            if (string.IsNullOrEmpty(body))
            {
                internalErrorDetail = CCO.ErrorLookup.Lookup("ApplyUpdate_InternalError");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, internalErrorDetail, "Utilities: ApplyUpdate: Update body not assigned");
                return;
            }

            // Data must be an element because it is later deep-copied into the method's input
            // item.
            XmlElement updata = (XmlElement)upb.SelectSingleNode("Data");
            if (updata == null)
            {
                internalErrorDetail = CCO.ErrorLookup.Lookup("ApplyUpdate_InternalError");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, internalErrorDetail, "Utilities: ApplyUpdate: Tag <Data> not found");
                return;
            }

            XmlNode labupd = upb.SelectSingleNode("Type");
            // A missing Type tag means 'VB', which RunUpdateBody refuses.
            string updType = "VB"; // default type
            if (labupd != null)
            {
                updType = labupd.InnerText;
            }

            string updLog = null;

            // log request parameters
            WriteLog(updName + "_full", "inDom:\r\n" + inDom.OuterXml);

            InnovatorDatabase cnn = CCO.DB.InnDatabase;
            string sql = "SELECT [ID] FROM " + cnn.GetTableName("applied_updates") + "WHERE [UP_NUMBER] = @up_number";
            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@up_number", InnovatorDataType.string_, updNumber);
            InnovatorDataSet applied_updates = cnn.ExecuteSelectCommand(sql, parameters);
            // Any existing row for this update number stops the run; the rejection is logged to
            // both the _error and _full logs.
            if (!applied_updates.Eof)
            {
                string upError = CCO.ErrorLookup.Lookup("ApplyUpdate_UpdateAlreadyApplied", updNumber);
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, upError);

                // log response parameters
                WriteLog(updName + "_error", upError);
                WriteLog(updName + "_full", "outDom:\r\n" + outDom.OuterXml);

                return;
            }

            // run update
            RunUpdateBody(updName, updType, body, updata, outDom);

            // Any fault, including a zero-code fault, marks the run as failed before anything is
            // recorded.
            if (XML.HasAnyFault(outDom))
            {
                // log response parameters
                WriteLog(updName + "_full", "outDom:\r\n" + outDom.OuterXml);

                updLog = "The '" + updName + "' update has been finished.\r\n" +
                                    "Return value: FAILED";
                WriteLog(updName + "_brief", updLog);

                return;
            }


            // inDom is reused to hold the record request; the literal '__now()' is sent as
            // date_applied.
            inDom.LoadXml("<Item type='Applied Updates'><up_number>" + updNumber + "</up_number>" +
                                "<name>" + updName + "</name>" +
                                "<update_generation>" + updGeneration + "</update_generation>" +
                                "<date_applied>__now()</date_applied>" +
                            "</Item>");

            AddItemInternal(inDom, outDom);

            // At this stage only non-zero faults count as failure.
            if (XML.HasNonZeroFault(outDom))
            {
                // log response parameters
                WriteLog(updName + "_full", "outDom:\r\n" + outDom.OuterXml);

                updLog = "The '" + updName + "' update has been finished.\r\n" +
                                    "Return value: FAILED";
                WriteLog(updName + "_brief", updLog);

                return;
            }

            // log response parameters
            WriteLog(updName + "_full", "outDom:\r\n" + outDom.OuterXml);

            updLog = "The '" + updName + "' update has been finished.\r\n" +
                                "Return value: OK";
            WriteLog(updName + "_brief", updLog);
        }

        /// <summary>
        /// VB bodies are refused with NotImplementedException. Any other type is run as a method:
        /// the body gets a new id, a local-time code date and an MD5 hash, runs as the super user
        /// identity with warnings treated as errors, and receives
        /// &lt;Item&gt;&lt;name&gt;upName&lt;/name&gt; plus a deep copy of the Data element as
        /// input.
        /// </summary>
        internal void RunUpdateBody(string upName, string upType, string upBody, XmlElement upData, XmlDocument outDom)
        {
            if (string.Equals(upType, "VB", StringComparison.OrdinalIgnoreCase))
            {
                throw new NotImplementedException("Update syntax not support in Innovator 7.2 and above");
            }
            else
            {
                string hash = Conversions.ToString(ExtensionMethods.Md5String64(upBody));
                // The code date is the current UTC time converted to the session's time zone.
                string codeDate = DateTimeConverter.ToLocalString(I18nSessionContext.Current.GetTimeZone(CCO.Cache), DateTime.UtcNow);

                CacheMethodInfo cacheData = new CacheMethodInfo(NewId(), upName, codeDate, upType, upBody, hash, SysIdentities.Super_User);
                cacheData.TreatWarningsAsErrors = true;

                XmlDocument itemDom = XML.CreateNewXMLDocument("<Item><name/></Item>");
                XmlNode nameNode = itemDom.SelectSingleNode("/Item/name");
                nameNode.InnerText = upName;
                itemDom.DocumentElement.AppendChild(itemDom.ImportNode(upData, true));
                // The method's result or fault lands in outDom, where ApplyUpdate checks it.
                CCO.ApplyItem.ExecuteMethod(cacheData, itemDom, outDom, EventSpecificData.None, null);
            }
        }


        public void WriteLog(string logFile, string text)
        {
            string logDir = GetLogsFolderPath();
            // Like WriteDebug but adds the database name to the header line; since SaveTextData
            // rolls back on failure, a failed log write also rolls back caches and transactions.
            logFile = Path.Combine(logDir, logFile + ".log");

            SaveTextData(logFile, "\r\n" + Conversions.ToString(VB.DateAndTime.Now) + " " + CCO.DB.DatabaseName + " :\r\n" + text + "\r\n", true);
        }
        #endregion IOM support methods - new functions since IOM 3.0

        /// <summary>
        /// Computes the difference between two tick counts.
        /// </summary>
        /// <param name="endTicks">The end ticks.</param>
        /// <param name="startTicks">The start ticks.</param>
        /// <returns></returns>
        [Obsolete("Obsolete starting from 9.3 SP5. Use TickDiff instead", false)]
        public static int tick_diff(int endTicks, int startTicks)
        {
            // Forwards to TickDiff unchanged.
            return TickDiff(endTicks, startTicks);
        }


        /// <summary>
        /// Computes the difference between two tick counts.
        /// </summary>
        /// <param name="endTicks">The end ticks.</param>
        /// <param name="startTicks">The start ticks.</param>
        /// <returns></returns>
        public static int TickDiff(int endTicks, int startTicks)
        {
            int tick_diffReturn = 0;
            //Note   TickCount will wraparound from a positive value to a negative value
            tick_diffReturn = unchecked(endTicks - startTicks);
            // A negative difference gets int.MaxValue added: end 100 and start 200 give -100,
            // returned as 2147483547. A counter wrap such as start 2147483640 and end -2147483643
            // already gives 13 through unchecked arithmetic.
            if (tick_diffReturn < 0)
            {
                tick_diffReturn = tick_diffReturn + 2147483647;
            }
            return tick_diffReturn;
        }

        public void CreateSystemLogRecord(string eventType, string methodName, string loginName, string comment)
        {
            // eventType must be an EventSpecificData member name, matched case-sensitively;
            // Enum.Parse throws for anything else, and the value selects the system event that
            // writes the log record.
            EventSpecificData eventTypeVal = (EventSpecificData)Conversions.ToInteger(Enum.Parse(typeof(EventSpecificData), eventType));
            CCO.SystemEvent[eventTypeVal].CreateSystemLogRecord(methodName, loginName, comment);
        }


        /// <summary>
        /// Writes binary data to a file.
        /// </summary>
        /// <param name="fileName">Full file name</param>
        /// <param name="byteArray">Byte array containing data to write to</param>
        public void SaveBinaryData(string fileName, byte[] byteArray)
        {
            try
            {
                // FileMode.Create creates the file or truncates an existing one before writing.
                using (FileStream stream = new FileStream(fileName, FileMode.Create, FileAccess.Write))
                {
                    BinaryWriter writer = new BinaryWriter(stream);
                    //Write the data
                    writer.Write(byteArray);
                }
            }
            catch (Exception ex)
            {
                // Any IO failure becomes a rollback of caches and transactions followed by a
                // general server fault carrying the original message.
                RollbackTransactionsAndThrowException(ex.Message);
            }
        }

        /// <summary>
        /// Writes text to a file, optionally appending it.
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="text2Save"></param>
        /// <param name="append2File"></param>
        public void SaveTextData(string fileName, string text2Save, bool append2File)
        {
            try
            {
                // append2File false overwrites an existing file; true adds to its end and creates
                // it when missing.
                using (StreamWriter sw = new StreamWriter(fileName, append2File))
                {
                    sw.Write(text2Save);
                }
            }
            catch (Exception ex)
            {
                // Failures are handled as in SaveBinaryData, so callers such as WriteLog roll back
                // on a failed write too.
                RollbackTransactionsAndThrowException(ex.Message);
            }
        }

        /// <summary>
        /// Creates a folder if it does not exist.
        /// </summary>
        /// <param name="path"></param>
        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        public void CreateFolder(string path)
        {
            // An existing folder is left alone.
            if (!Directory.Exists(path))
            {
                Directory.CreateDirectory(path);
            }
        }

        /// <summary>
        /// Given a file name it tries to map this file to server file system 
        /// (i.e., maps file/directory name to absolute name on the server)
        /// </summary>
        /// <param name="fileName">file path</param>
        /// <returns>Absolute file path</returns>
        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "mapfilename")]
        public string mapfilename(string fileName)
        {
            if (string.IsNullOrEmpty(fileName))
            {
                throw new ArgumentNullException("fileName");
            }

            // Only names starting with '.' are treated as relative and resolved under the base
            // directory; './logs/a.txt' is combined with it, while 'logs/a.txt' and absolute paths
            // are returned unchanged.
            if (fileName.Length > 0 && fileName.StartsWith(".", StringComparison.Ordinal))
            {
                return ServerMapPath(fileName);
            }
            else
            {
                return fileName;
            }
        }

        /// <summary>
        /// Logs a message to a file. The writer is kept in the Application object under lock.
        /// </summary>
        /// <param name="fileName">File to write to</param>
        /// <param name="msg">Message</param>
        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "log")]
        public void log(string fileName, string msg)
        {
            if (string.IsNullOrEmpty(msg))
            {
                throw new ArgumentNullException("msg");
            }

            // Null or empty file names throw through mapfilename before the lock is taken.
            string mappedFileName = mapfilename(fileName);
            try
            {
                // The application lock guards both the writer cache and the write, so concurrent
                // requests do not interleave their text.
                CCO.ApplicationII.Lock();
                // One StreamWriter per mapped file name is kept in application state and reused by
                // later calls; it is opened in append mode the first time.
                StreamWriter wrt = (StreamWriter)CCO.ApplicationII[mappedFileName];
                if (wrt == null)
                {
                    wrt = new StreamWriter(mappedFileName, true);
                    CCO.ApplicationII[mappedFileName] = wrt;
                }
                wrt.Write(msg);
                // Each message ends with CRLF, added only when the message lacks it.
                if (!msg.EndsWith("\r\n", StringComparison.Ordinal))
                {
                    wrt.Write("\r\n");
                }
            }
            finally
            {
                CCO.ApplicationII.Unlock();
            }
        }


        /// <summary>
        /// Whether or not a file exists...
        /// </summary>
        /// <param name="filePath">File path</param>
        /// <returns>Whether or not the file exists</returns>
        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        public bool FileExists(string filePath)
        {
            return File.Exists(filePath);
        }


        /// <summary>
        /// Whether or not a folder exists...
        /// </summary>
        /// <param name="folderPath">Folder path</param>
        /// <returns>Whether or not the folder exists</returns>
        [SuppressMessage("Microsoft.Performance", "CA1822:MarkMembersAsStatic")]
        public bool FolderExists(string folderPath)
        {
            return Directory.Exists(folderPath);
        }

        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "AML")]
        public void ApplyAML(XmlDocument amlDom, XmlDocument passedResponseDom)
        {
            if (amlDom == null)
            {
                throw new ArgumentNullException("amlDom");
            }

            if (passedResponseDom == null)
            {
                throw new ArgumentNullException("passedResponseDom");
            }

            XmlDocument outDom = passedResponseDom;
            // Only the first AML element in the document is used; a missing one is reported as a
            // fault.
            XmlNode aml = amlDom.SelectSingleNode("//AML");
            if (aml == null)
            {
                string sError = CCO.ErrorLookup.Lookup("ApplyAML_AMLTagMissing");

                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, sError);
                return;
            }

            XmlDocument uAMLDom = XML.CreateNewXMLDocument();

            XmlDocument tmpOut = XML.CreateNewXMLDocument();
            // Result items of every applied child are collected under this one result node of the
            // caller's document.
            XmlElement resNode = XML.MakeBordersImplementation(outDom);

            XmlNodeList amlNodes = aml.SelectNodes("./*");

            // Each child is applied on its own in a fresh document, so results of earlier items
            // are already in outDom when a later one fails.
            foreach (XmlElement itemNd in amlNodes)
            {
                uAMLDom.RemoveAll();
                uAMLDom.AppendChild(uAMLDom.ImportNode(itemNd, true));

                // Any child that is not an Item stops processing with a malformed-XML fault.
                if (string.Compare(itemNd.LocalName, "Item", false) == 0)
                {
                    CCO.ApplyItem.ApplyItem_Internal(uAMLDom, tmpOut);
                }
                else
                {
                    string sErrorDetail = CCO.ErrorLookup.Lookup("ApplyAML_MalformedXML");

                    XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, sErrorDetail);
                    return;
                }

                // Check for errors
                if (XML.HasAnyFault(tmpOut))
                {
                    // On a fault, outDom receives a copy of the failing result and the loop stops;
                    // later items are not applied.
                    XML.CopyXmlDocument(outDom, tmpOut);
                    return;
                }

                // Copy the result out
                XmlNodeList itemList = tmpOut.SelectNodes(@"/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item");
                // With no Envelope/Body/Result wrapper, top-level Items anywhere in the document
                // are taken instead.
                if (itemList.Count == 0)
                {
                    // Patch old format returned from ApplyItem 
                    itemList = tmpOut.SelectNodes("//Item[not(ancestor::node()[local-name()='Item'])]");
                }

                foreach (XmlElement itemResponseNode in itemList)
                {
                    resNode.AppendChild(outDom.ImportNode(itemResponseNode, true));
                }
            }
        }


        internal void SetNullBooleanTo0(XmlDocument outDom)
        {
            InnovatorDatabase cnn = CCO.DB.InnDatabase;
            string sqlSel1 = null;

            //~ get all item types 
            ItemTypeInfo itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, "ItemType");
            // Every ItemType row is visited, and for each one its instance table is updated.
            IList<string> allItemsIds = DB.GetAllItemsFromDatabase(cnn, itemType);

            InnovatorDBCommandParameterCollection parametersSel1 = new InnovatorDBCommandParameterCollection();
            // parametersSel1 is reused: its @id is overwritten per item type and serves both the
            // table lookup and the property query.
            parametersSel1.Add("@id", InnovatorDataType.item_, "");
            parametersSel1.Add("@data_type", InnovatorDataType.string_, "boolean");

            InnovatorDBCommandParameterCollection parametersSel2 = new InnovatorDBCommandParameterCollection();
            parametersSel2.Add("@val", InnovatorDataType.string_, "0");

            foreach (string itemTypeId in allItemsIds)
            {
                parametersSel1[0].Value = itemTypeId;

                InnovatorDataSet tableNameDs = cnn.ExecuteSelectCommand("select instance_data from " + CCO.DB.InnDatabase.GetTableName("ITEMTYPE")
                                                                        + " where id=@id", parametersSel1);
                // instance_data names the table, and GetTableName turns it into the physical table
                // name.
                string idTableName = Conversions.ToString(tableNameDs[0]);
                idTableName = CCO.DB.InnDatabase.GetTableName(idTableName);

                sqlSel1 = "SELECT [NAME] FROM " + CCO.DB.InnDatabase.GetTableName("PROPERTY") + " WHERE [data_type]=@data_type AND [source_id]=@id";
                InnovatorDataSet propRs = cnn.ExecuteSelectCommand(sqlSel1, parametersSel1);

                while (!propRs.Eof)
                {
                    // Each boolean property column has its NULL values set to '0'; rows already
                    // holding a value are untouched.
                    sqlSel1 = "UPDATE " + idTableName + " SET " + Conversions.ToString(propRs[0]) + "=@val"
                              + " where " + Conversions.ToString(propRs[0]) + " IS NULL";
                    cnn.ExecuteSQL(sqlSel1, parametersSel2);
                    propRs.MoveNext();
                }
            }
            // outDom is replaced with a plain Ok result once every item type has been processed.
            outDom.LoadXml("<Result>Ok</Result>");
        }


        #region User management methods

        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "inDom")]
        public void GetUsersList(XmlDocument inDom, XmlDocument outDom)
        {
            ISecurityPermissions securityPermissions = new SecurityPermissions();
            // Only super users may list sessions; the check throws before any state is read.
            securityPermissions.ThrowErrorIfNotSuperUser(CCO.ErrorLookup, "GetUsersList", true);

            GetUsersList(CCO.ApplicationII, new LicenseManager(CCO), CCO.SessionII.ArasSessionId, outDom);
        }

        /// <summary>
        /// Scans application state for keys starting with the 10-character user-session prefix and
        /// adds one aras_user element per key, with the rest of the key as id, the fields of its
        /// stored object array and the consumed license features; the caller's own session is
        /// flagged self='true'.
        /// </summary>
        internal static void GetUsersList(IInnovatorApplication innovatorApplication, ILicenseManager licenseManager, string arasSessionId, XmlDocument outDom)
        {
            if (outDom == null)
            {
                throw new ArgumentNullException("outDom");
            }

            XmlNode resultNode = CCProxy.MakeBordersInternal(outDom);

            IEnumerator enumerator = innovatorApplication.GetEnumerator();

            while (enumerator.MoveNext())
            {
                string sname = Conversions.ToString(enumerator.Current);

                // InStr returns 1 only when the prefix sits at the very start of the key.
                if (VB.Strings.InStr(1, sname, "aras_user_", VB.CompareMethod.Binary) == 1)
                {
                    // Key length minus 10 drops the prefix: prefix plus 'ABC' gives the session id
                    // 'ABC'.
                    string sessionId = VB.Strings.Right(sname, VB.Strings.Len(sname) - 10);
                    // The stored array holds login, login time, last activity, comments and
                    // database name in slots 0 to 4.
                    object[] arr = (object[])innovatorApplication[sname];
                    XmlElement item = XML.AppendNewNode(resultNode, "aras_user");
                    item.SetAttribute("id", sessionId);

                    XML.SetItemProperty(item, "login", Conversions.ToString(arr[0]));
                    XML.SetItemProperty(item, "loginTime", Conversions.ToString(arr[1]));
                    XML.SetItemProperty(item, "lastActivity", Conversions.ToString(arr[2]));
                    XML.SetItemProperty(item, "comments", Conversions.ToString(arr[3]));
                    XML.SetItemProperty(item, "db", Conversions.ToString(arr[4]));
                    // The full application key, prefix included, is what is handed to the license
                    // manager.
                    XML.SetItemProperty(item, "consumed_features", GetConsumedFeatures(licenseManager, sname));

                    if (string.Equals(arasSessionId, sessionId, StringComparison.Ordinal))
                    {
                        item.SetAttribute("self", "true");
                    }
                }
            }
        }


        /// <summary>
        /// Joins the names of the consumed features with ';', e.g. 'A;B'; no features give an empty
        /// string.
        /// </summary>
        private static string GetConsumedFeatures(ILicenseManager licenseManager, string arasSessionId)
        {
            IEnumerable<IFeature> consumedFeatures = licenseManager.GetConsumedFeatures(arasSessionId);
            string[] consumedFeatureNamesArray = new string[consumedFeatures.Count()];
            for (int i = 0; i <= consumedFeatures.Count() - 1; i++)
            {
                consumedFeatureNamesArray[i] = consumedFeatures.ElementAt(i).Name;
            }

            return string.Join(";", consumedFeatureNamesArray);
        }

        public void DeleteUsers(XmlDocument inDom, XmlDocument outDom)
        {
            if (inDom == null)
            {
                throw new ArgumentNullException("inDom");
            }

            if (outDom == null)
            {
                throw new ArgumentNullException("outDom");
            }

            ISecurityPermissions securityPermissions = new SecurityPermissions();
            // Only super users may delete sessions; the check throws before the request is
            // examined.
            securityPermissions.ThrowErrorIfNotSuperUser(CCO.ErrorLookup, "DeleteUsers", true);

            // Each aras_user element with action='delete' removes the application session named by
            // the prefix plus its id; a request with none is a fault.
            XmlNodeList mNodes = inDom.SelectNodes("//aras_user[@action='delete']");

            if (mNodes.Count == 0)
            {
                string internalErrorDetail = CCO.ErrorLookup.Lookup("DeleteUsers_InternalError");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, internalErrorDetail, "Utilities: DeleteUsers: Users to be deleted are not specisied.");
                return;
            }

            for (int i = 0; i <= mNodes.Count - 1; i++)
            {
                CCO.Permissions.RemoveSessionFromApp("aras_user_" + ((XmlElement)mNodes[i]).GetAttribute("id"));
            }

            // The reply is a plain 'ok' message once every listed session has been removed.
            MakeResponseMessage(outDom, "ok");
        }
        #endregion User management methods


        #region log methods
        public string GetIdentityNameByUserId(string userId)
        {
            // The user's identity is found through its Alias relationship.
            return GetIdentityInfoByUserId(userId, "NAME");
        }

        public string GetIdentityIdByUserId(string userId)
        {
            // Same lookup as GetIdentityNameByUserId, returning the identity's id column instead.
            return GetIdentityInfoByUserId(userId, "ID");
        }

        /// <exclude />
        /// <summary>Gets identity info by userId from database.</summary>
        /// <param name="userId">User id.</param>
        /// <param name="propertyName">Name of returned property.</param>
        /// <returns>
        /// Value of specified property or empty string if there is no information.
        /// </returns>
        private string GetIdentityInfoByUserId(string userId, string propertyName)
        {
            InnovatorDatabase innDatabase = InnDatabase;
            // Follows the user's Alias rows to their identity and returns the requested column,
            // 'ID' or 'NAME'; with several aliases the first row returned is used, and no alias
            // gives the empty string.
            string strSql = "\r\nSELECT ident.[ID], \r\n       ident.[NAME]\r\nFROM   " +
                            InnDatabase.GetTableName("Identity") + " ident \r\nINNER JOIN " + InnDatabase.GetTableName("Alias") +
                            " al ON al.[SOURCE_ID] = @id\r\nWHERE  ident.[ID] = al.[RELATED_ID]";
            InnovatorDBCommandParameterCollection strSqlParameters = new InnovatorDBCommandParameterCollection();
            strSqlParameters.Add("@id", InnovatorDataType.item_, userId);
            InnovatorDataSet dataSet = innDatabase.ExecuteSelectCommand(strSql, strSqlParameters);
            if (dataSet.Eof)
                return "";
            return Conversions.ToString(dataSet[propertyName]);
        }

        public string GetIdentityNameByIdentityId(string identityId)
        {
            // Direct lookup by identity id; an unknown id gives the empty string.
            string strSql = "SELECT [NAME] FROM " + InnDatabase.GetTableName("Identity") + " WHERE [ID] = @id";
            InnovatorDBCommandParameterCollection strSqlParameters = new InnovatorDBCommandParameterCollection();
            strSqlParameters.Add("@id", InnovatorDataType.item_, identityId);
            InnovatorDataSet dataSet = InnDatabase.ExecuteSelectCommand(strSql, strSqlParameters);
            if (dataSet.Eof)
                return "";
            return Conversions.ToString(dataSet["name", null]);
        }

        public string GetSystemIdentity(string systemIdentityName, XmlElement item)
        {
            string theIdentity = null;

            // Names other than Creator, Owner and Manager, compared case-sensitively, are returned
            // unchanged.
            if (!string.Equals(systemIdentityName, "Creator", StringComparison.Ordinal) &&
                !string.Equals(systemIdentityName, "Owner", StringComparison.Ordinal) &&
                !string.Equals(systemIdentityName, "Manager", StringComparison.Ordinal))
            {
                theIdentity = systemIdentityName;
                return theIdentity;
            }


            string theIdentityId = "";

            if (string.Equals(systemIdentityName, "Creator", StringComparison.Ordinal))
            {
                theIdentityId = "created_by_id";
                string item_created_by_id = GetItemProperty(item, theIdentityId);
                // Creator reads created_by_id, a user id, and resolves it through the alias to an
                // identity name.
                return GetIdentityNameByUserId(item_created_by_id);
            }
            else
                if (string.Equals(systemIdentityName, "Owner", StringComparison.Ordinal))
            {
                theIdentityId = "owned_by_id";
            }
            else if (string.Equals(systemIdentityName, "Manager", StringComparison.Ordinal))
            {
                theIdentityId = "managed_by_id";
            }

            // Owner and Manager read owned_by_id or managed_by_id, which already hold identity
            // ids, and return that identity's name.
            string item_owned_by_id = GetItemProperty(item, theIdentityId);
            theIdentity = GetIdentityNameByIdentityId(item_owned_by_id);
            return theIdentity;
        }


        public void LogMessage(XmlDocument inDom, XmlDocument outDom)
        {
            if (inDom == null)
            {
                throw new ArgumentNullException("inDom");
            }

            if (outDom == null)
            {
                throw new ArgumentNullException("outDom");
            }

            XmlNode messageNode = inDom.SelectSingleNode("//message");
            // Used when the request has no message element.
            string message = "no message";
            if (messageNode != null)
            {
                message = messageNode.InnerText;
            }

            // The message is written only when the debug log is open; otherwise the reply says so
            // instead of faulting.
            if (CCO.Logger.debuglogp())
            {
                CCO.Logger.debuglog("LogMessage", message);
                MakeResponseMessage(outDom, "ok");
            }
            else
            {
                MakeResponseMessage(outDom, "debug log not open");
            }
        }
        #endregion log methods

        /// <summary>
        /// Member names are all lowercase so Enum.TryParse can match an action after lower-casing;
        /// unknown is the first member, the default value and the fallback for names that do not
        /// parse.
        /// </summary>
        private enum SoapActionType
        {
            unknown,
            activateactivity,
            additem,
            applyaml,
            applyitem,
            applymethod,
            applysql,
            applyupdate,
            buildprocessreport,
            cancelworkflow,
            clearcache,
            clearhistory,
            cloneform,
            closeworkflow,
            copyitem,
            copyitem2,
            createitem,
            createfileexchangetxn,
            deleteitem,
            deleteusers,
            edititem,
            evaluateactivity,
            executeescalations,
            executereminders,
            exportitemtype,
            generatenewguid,
            generatenewguidex,
            generateparametersgrid,
            generaterelationshipstabbar,
            generaterelationshipstable,
            getaffecteditems,
            getassignedactivities,
            getassignedtasks,
            getcurrentuserid,
            gethistoryitems,
            getidentitylist,
            getitem,
            getitemallversions,
            getitemlastversion,
            getitemnextstates,
            getitemrelationships,
            getitemtypebyformid,
            getitemwhereused,
            getmaintreeitems,
            getnextsequence,
            getpermissionsforclient,
            getuserslist,
            getuserworkingdirectory,
            instantiateworkflow,
            loadprocessinstance,
            lockitem,
            logoff,
            mergeitem,
            newitem,
            newrelationship,
            populaterelationshipsgrid,
            populaterelationshipstables,
            promoteitem,
            purgeitem,
            reassignactivity,
            rebuildkeyedname,
            rebuildview,
            resetallitemsaccess,
            resetitemaccess,
            resetlifecycle,
            setdefaultlifecycle,
            setnullbooleanto0,
            setuserworkingdirectory,
            skipitem,
            startdefaultworkflow,
            startfileexchangetxn,
            startnamedworkflow,
            startworkflow,
            unlockall,
            unlockitem,
            updateitem,
            validateuser,
            getcheckupdateinfo,
            validatevote,
            validateworkflowmap,
            vaultapplyitem,
            vaultapplyaml,
            servererrortest,
            logmessage,
            compilemethod,
            transformvaultserverurl,
            getitemtypeforclient,
            getformfordisplay,
            getconfigurablegridmetadata,
            changeuserpassword,
            storeversionfile,
            loadversionfile,
            deleteversionfile,
            processreplicationqueue,
            replicationexecutionresult,
            processfiletransferresult
        }

        /// <summary>
        /// Maps an action name in any case to its canonical spelling, e.g. 'getitem' or 'GETITEM'
        /// to 'GetItem'; names without a case here, unknown ones included, are returned unchanged.
        /// </summary>
        internal static string TransformSoapActionStyle(string soapAction)
        {
            SoapActionType soapActionType = SoapActionType.unknown;
            // Lower-casing before TryParse is what makes matching independent of the caller's
            // casing.
            if (!Enum.TryParse(VB.Strings.LCase(soapAction), out soapActionType))
                soapActionType = SoapActionType.unknown;

            switch (soapActionType)
            {
                case SoapActionType.activateactivity: return "ActivateActivity";
                case SoapActionType.additem: return "AddItem";
                case SoapActionType.applyaml: return "ApplyAML";
                case SoapActionType.applyitem: return "ApplyItem";
                case SoapActionType.applymethod: return "ApplyMethod";
                case SoapActionType.applysql: return "ApplySQL";
                case SoapActionType.applyupdate: return "ApplyUpdate";
                case SoapActionType.buildprocessreport: return "BuildProcessReport";
                case SoapActionType.cancelworkflow: return "CancelWorkflow";
                case SoapActionType.clearcache: return "ClearCache";
                case SoapActionType.clearhistory: return "ClearHistory";
                case SoapActionType.cloneform: return "CloneForm";
                case SoapActionType.closeworkflow: return "CloseWorkflow";
                case SoapActionType.copyitem: return "CopyItem";
                case SoapActionType.copyitem2: return "CopyItem2Internal";
                case SoapActionType.createitem: return "CreateItem";
                case SoapActionType.createfileexchangetxn: return "CreateFileExchangeTxn";
                case SoapActionType.deleteitem: return "DeleteItem";
                case SoapActionType.deleteusers: return "DeleteUsers";
                case SoapActionType.edititem: return "EditItem";
                case SoapActionType.evaluateactivity: return "EvaluateActivity";
                case SoapActionType.executeescalations: return "ExecuteEscalations";
                case SoapActionType.executereminders: return "ExecuteReminders";
                case SoapActionType.exportitemtype: return "ExportItemType";
                case SoapActionType.generatenewguid: return "GenerateNewGUID";
                case SoapActionType.generatenewguidex: return "GenerateNewGUIDEx";
                case SoapActionType.generateparametersgrid: return "GenerateParametersGrid";
                case SoapActionType.generaterelationshipstabbar: return "GenerateRelationshipsTabbar";
                case SoapActionType.generaterelationshipstable: return "GenerateRelationshipsTable";
                case SoapActionType.getaffecteditems: return "GetAffectedItems";
                case SoapActionType.getassignedactivities: return "GetAssignedActivities";
                case SoapActionType.getassignedtasks: return "GetAssignedTasks";
                case SoapActionType.getcurrentuserid: return "GetCurrentUserID";
                case SoapActionType.gethistoryitems: return "GetHistoryItems";
                case SoapActionType.getidentitylist: return "GetIdentityList";
                case SoapActionType.getitem: return "GetItem";
                case SoapActionType.getitemallversions: return "GetItemAllVersions";
                case SoapActionType.getitemlastversion: return "GetItemLastVersion";
                case SoapActionType.getitemnextstates: return "GetItemNextStates";
                case SoapActionType.getitemrelationships: return "GetItemRelationships";
                case SoapActionType.getitemtypebyformid: return "GetItemTypeByFormID";
                case SoapActionType.getitemwhereused: return "GetItemWhereUsed";
                case SoapActionType.getmaintreeitems: return "GetMainTreeItems";
                case SoapActionType.getnextsequence: return "GetNextSequence";
                case SoapActionType.getpermissionsforclient: return "GetPermissionsForClient";
                case SoapActionType.getuserslist: return "GetUsersList";
                case SoapActionType.getuserworkingdirectory: return "GetUserWorkingDirectory";
                case SoapActionType.instantiateworkflow: return "InstantiateWorkflow";
                case SoapActionType.loadprocessinstance: return "LoadProcessInstance";
                case SoapActionType.lockitem: return "LockItem";
                case SoapActionType.logoff: return "LogOff";
                case SoapActionType.mergeitem: return "MergeItem";
                case SoapActionType.newitem: return "NewItem";
                case SoapActionType.newrelationship: return "NewRelationship";
                case SoapActionType.populaterelationshipsgrid: return "PopulateRelationshipsGrid";
                case SoapActionType.populaterelationshipstables: return "PopulateRelationshipsTables";
                case SoapActionType.promoteitem: return "PromoteItem";
                case SoapActionType.purgeitem: return "PurgeItem";
                case SoapActionType.reassignactivity: return "ReassignActivity";
                case SoapActionType.rebuildkeyedname: return "RebuildKeyedName";
                case SoapActionType.rebuildview: return "RebuildView";
                case SoapActionType.resetallitemsaccess: return "ResetAllItemsAccess";
                case SoapActionType.resetitemaccess: return "ResetItemAccess";
                case SoapActionType.resetlifecycle: return "ResetLifeCycle";
                case SoapActionType.setdefaultlifecycle: return "SetDefaultLifeCycle";
                case SoapActionType.setnullbooleanto0: return "SetNullBooleanTo0";
                case SoapActionType.setuserworkingdirectory: return "SetUserWorkingDirectory";
                case SoapActionType.skipitem: return "SkipItem";
                case SoapActionType.startdefaultworkflow: return "StartDefaultWorkflow";
                case SoapActionType.startfileexchangetxn: return "StartFileExchangeTxn";
                case SoapActionType.startnamedworkflow: return "StartNamedWorkflow";
                case SoapActionType.startworkflow: return "StartWorkflow";
                case SoapActionType.unlockall: return "UnlockAll";
                case SoapActionType.unlockitem: return "UnlockItem";
                case SoapActionType.updateitem: return "UpdateItem";
                case SoapActionType.validateuser: return "ValidateUser";
                case SoapActionType.getcheckupdateinfo: return "GetCheckUpdateInfo";
                case SoapActionType.validatevote: return "ValidateVote";
                case SoapActionType.validateworkflowmap: return "ValidateWorkflowMap";
                case SoapActionType.vaultapplyitem: return "VaultApplyItem";
                case SoapActionType.servererrortest: return "ServerErrorTest";
                case SoapActionType.logmessage: return "LogMessage";
                case SoapActionType.compilemethod: return "CompileMethod";
                case SoapActionType.transformvaultserverurl: return "TransformVaultServerURL";
                case SoapActionType.getitemtypeforclient: return "GetItemTypeForClient";
                case SoapActionType.getformfordisplay: return "GetFormForDisplay";
                case SoapActionType.getconfigurablegridmetadata: return "GetConfigurableGridMetadata";
                case SoapActionType.changeuserpassword: return "ChangeUserPassword";
                case SoapActionType.storeversionfile: return "StoreVersionFile";
                case SoapActionType.loadversionfile: return "LoadVersionFile";
                case SoapActionType.deleteversionfile: return "DeleteVersionFile";
                case SoapActionType.processreplicationqueue: return "ProcessReplicationQueue";
                case SoapActionType.replicationexecutionresult: return "ReplicationExecutionResult";
            }

            return soapAction;
        }

        /// <summary>
        /// Soap action transform.
        /// </summary>
        /// <param name="soapAction">Soap action.</param>
        /// <param name="inDom">Xml input document for analysis.</param>
        /// <param name="outDom">Xml input document where result is copying and showing after.</param>
        /// <param name="securityCheck">Searching SuperUser in var collection by key.</param>
        [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")]
        public void ApplySoapAction(string soapAction, XmlDocument inDom, XmlDocument outDom, bool securityCheck)
        {
            // The name is canonicalized and then lower-cased again to select the enum member, so
            // dispatch also ignores the caller's casing.
            soapAction = TransformSoapActionStyle(soapAction);

            SoapActionType soapActionType = SoapActionType.unknown;
            if (!Enum.TryParse(VB.Strings.LCase(soapAction), out soapActionType))
                soapActionType = SoapActionType.unknown;

            switch (soapActionType)
            {
                case SoapActionType.activateactivity:
                    CCO.Workflow.ActivateActivity(inDom);
                    break;

                case SoapActionType.additem:
                    CCO.AddItem.AddItemImpl(inDom, outDom);
                    break;

                case SoapActionType.applyaml:
                    CCO.Utilities.ApplyAML(inDom, outDom);
                    break;

                case SoapActionType.applyitem:
                    CCO.ApplyItem.ApplyItem_Internal(inDom, outDom);
                    break;

                case SoapActionType.applymethod:
                    CCO.ApplyItem.ApplyMethodInternal(inDom, outDom);
                    break;

                case SoapActionType.applysql:
                    // ApplySQL, ApplyUpdate, ClearCache and ServerErrorTest are gated to super
                    // users, and only when securityCheck is set; ApplyTemplate passes false.
                    if (securityCheck)
                    {
                        CCO.Permissions.ErrorIfNotSuperUser(soapAction);
                    }

                    CCO.ApplyItem.ApplySqlInternal(inDom, outDom);
                    break;

                case SoapActionType.applyupdate:
                    if (securityCheck)
                    {
                        CCO.Permissions.ErrorIfNotSuperUser(soapAction);
                    }

                    CCO.Utilities.ApplyUpdate(inDom, outDom);
                    break;

                case SoapActionType.buildprocessreport:
                    CCO.Workflow.BuildProcessReport(inDom, outDom);
                    break;

                case SoapActionType.cancelworkflow:
                    CCO.Workflow.CancelWorkflowInternal(inDom, outDom);
                    break;

                case SoapActionType.clearcache:
                    if (securityCheck)
                    {
                        CCO.Permissions.ErrorIfNotSuperUser(soapAction);
                    }

                    CCO.Cache.ClearCache(outDom);
                    break;

                case SoapActionType.clearhistory:
                    CCO.DB.ClearHistory(outDom);
                    break;

                case SoapActionType.cloneform:
                    CCO.Utilities.CloneForm(ref inDom, ref outDom);
                    break;

                case SoapActionType.closeworkflow:
                    CCO.Workflow.CloseWorkflowInternal(inDom, outDom);
                    break;

                case SoapActionType.copyitem:
                    CCO.ExportImport.CopyItemInternal(inDom, outDom);
                    break;

                case SoapActionType.copyitem2:
                    CCO.ExportImport.CopyItem2Internal(inDom, outDom);
                    break;

                case SoapActionType.createitem:
                    CCO.ItemMethods.CreateItem(ref inDom, ref outDom);
                    break;

                case SoapActionType.createfileexchangetxn:
                    // File exchange utilities are created per call rather than reached through
                    // CCO.
                    Aras.Server.FileExchange.Utils f = new FileExchange.Utils();
                    f.CreateFileExchangeTxn(inDom, outDom);
                    break;

                case SoapActionType.deleteitem:
                    CCO.DeleteItem.DeleteItemInternal(inDom, outDom);
                    break;

                case SoapActionType.deleteusers:
                    CCO.Utilities.DeleteUsers(inDom, outDom);
                    break;

                case SoapActionType.edititem:
                    CCO.ApplyItem.EditItem(inDom, outDom);
                    break;

                case SoapActionType.evaluateactivity:
                    CCO.Workflow.EvaluateActivityInternal(inDom, outDom);
                    break;

                case SoapActionType.executeescalations:
                    CCO.Workflow.ExecuteEscalations(inDom, outDom);
                    break;

                case SoapActionType.executereminders:
                    CCO.Workflow.ExecuteReminders(inDom, outDom);
                    break;

                case SoapActionType.exportitemtype:
                    CCO.ExportImport.ExportItemType(inDom, outDom);
                    break;

                case SoapActionType.generatenewguid:
                    CCO.Utilities.GenerateNewGuid(outDom);
                    break;

                case SoapActionType.generatenewguidex:
                    CCO.Utilities.GenerateNewGuidEx(inDom, outDom);
                    break;

                case SoapActionType.generateparametersgrid:
                    CCO.GetItemGrid.GenerateParametersGrid(inDom, outDom);
                    break;

                case SoapActionType.generaterelationshipstabbar:
                    CCO.GetItemGrid.GenerateRelationshipsTabbar(inDom, outDom);
                    break;

                case SoapActionType.generaterelationshipstable:
                    CCO.GetItemGrid.GenerateRelationshipsTable(inDom, outDom);
                    break;

                case SoapActionType.getaffecteditems:
                    CCO.ItemMethods.GetAffectedItems(inDom, outDom);
                    break;

                case SoapActionType.getassignedactivities:
                    CCO.Workflow.GetAssignedActivities(inDom, outDom);
                    break;

                case SoapActionType.getassignedtasks:
                    CCO.Tasks.GetAssignedTasks(inDom, outDom);
                    break;

                case SoapActionType.getcurrentuserid:
                    CCO.DB.GetCurrentUserId(outDom);
                    break;
                case SoapActionType.gethistoryitems:
                    GetItemProxy.GetHistoryItems_Implementation();
                    break;

                case SoapActionType.getidentitylist:
                    Permissions.GetIdentityList(inDom, outDom);
                    break;

                case SoapActionType.getitem:
                    CCO.GetItem.GetItemInternal(inDom, outDom);
                    break;

                case SoapActionType.getitemallversions:
                    CCO.GetItem.GetItemAllVersionsInternal(inDom, outDom);
                    break;

                case SoapActionType.getitemlastversion:
                    CCO.GetItem.GetItemLastVersionInternal(inDom, outDom);
                    break;

                case SoapActionType.getitemnextstates:
                    CCO.LifeCycle.GetItemNextStates(inDom, outDom);
                    break;

                case SoapActionType.getitemrelationships:
                    CCO.GetItem.GetItemRelationshipsInternal(inDom, outDom);
                    break;

                case SoapActionType.getitemtypebyformid:
                    CCO.Utilities.GetItemTypeByFormId(inDom, outDom);
                    break;

                case SoapActionType.getitemwhereused:
                    CCO.WhereUsed.GetItemWhereUsed(CCO.DB.InnDatabase, inDom, outDom);
                    break;

                case SoapActionType.getmaintreeitems:
                    CCO.GetItemGrid.GetMainTreeItems(outDom);
                    break;

                case SoapActionType.getnextsequence:
                    CCO.DB.GetNextSequenceInternal(inDom, outDom);
                    break;

                case SoapActionType.getpermissionsforclient:
                    // The permission check's result is written into a response message as '1' or
                    // '0'.
                    CCO.XML.MakeResponseMessage(outDom, (CCO.Permissions.HasPermissionsForClientInternal(inDom) ? "1" : "0"));
                    break;

                case SoapActionType.getuserslist:
                    CCO.Utilities.GetUsersList(inDom, outDom);
                    break;

                case SoapActionType.getuserworkingdirectory:
                    CCO.DB.GetUserWorkingDirectoryInternal(inDom, outDom);
                    break;

                case SoapActionType.instantiateworkflow:
                    CCO.Workflow.InstantiateWorkflowInternal(inDom, outDom);
                    break;

                case SoapActionType.loadprocessinstance:
                    CCO.Workflow.LoadProcessInstance(inDom, outDom);
                    break;

                case SoapActionType.lockitem:
                    // Locking takes its collaborators as explicit arguments instead of reading
                    // them from CCO itself.
                    CCO.LockUnlock.LockItem(CCO.DB.InnDatabase, CCO.XML, CCO.Cache, CCO.Variables, CCO.ErrorLookup, CCO.ServerEvents, CCO.GetItem, CCO.AddItem, CCO.Permissions, inDom, outDom);
                    break;

                case SoapActionType.logoff:
                    CCO.Permissions.Logoff(inDom, outDom);
                    break;

                case SoapActionType.mergeitem:
                    CCO.ApplyItem.MergeItem(inDom, ref outDom);
                    break;

                case SoapActionType.newitem:
                    CCO.XML.NewItem(inDom, outDom);
                    break;

                case SoapActionType.newrelationship:
                    CCO.ApplyItem.NewRelationship(inDom, outDom);
                    break;

                case SoapActionType.populaterelationshipsgrid:
                    CCO.GetItemGrid.PopulateRelationshipsGrid(inDom, outDom);
                    break;

                case SoapActionType.populaterelationshipstables:
                    CCO.GetItemGrid.PopulateRelationshipsTables(inDom, outDom);
                    break;

                case SoapActionType.promoteitem:
                    CCO.LifeCycle.PromoteItem(inDom, outDom);
                    break;

                case SoapActionType.purgeitem:
                    CCO.DeleteItem.PurgeItem(inDom, outDom, false);
                    break;

                case SoapActionType.reassignactivity:
                    CCO.Workflow.ReassignActivity(inDom, outDom);
                    break;

                case SoapActionType.rebuildkeyedname:
                    CCO.Utilities.RebuildKeyedName(inDom, outDom);
                    break;

                case SoapActionType.rebuildview:
                    CCO.Utilities.RebuildViewInternal(inDom, outDom);
                    break;

                case SoapActionType.resetallitemsaccess:
                    CCO.Permissions.ResetAllItemsAccessInternal(inDom, outDom);
                    break;

                case SoapActionType.resetitemaccess:
                    CCO.Permissions.ResetItemAccessInternal(inDom, outDom);
                    break;

                case SoapActionType.resetlifecycle:
                    CCO.LifeCycle.ResetLifecycleInternal(inDom, outDom);
                    break;

                case SoapActionType.setdefaultlifecycle:
                    CCO.LifeCycle.SetDefaultLifecycleInternal(inDom, outDom);
                    break;

                case SoapActionType.setnullbooleanto0:
                    CCO.Utilities.SetNullBooleanTo0(outDom);
                    break;

                case SoapActionType.setuserworkingdirectory:
                    CCO.DB.SetUserWorkingDirectory(inDom, outDom);
                    break;

                case SoapActionType.skipitem:
                    CCO.ApplyItem.SkipItem(inDom, outDom);
                    break;

                case SoapActionType.startdefaultworkflow:
                    CCO.Workflow.StartDefaultWorkflow(ref inDom, ref outDom);
                    break;

                case SoapActionType.startfileexchangetxn:
                    Aras.Server.FileExchange.Utils fexU = new FileExchange.Utils();
                    fexU.StartFileExchangeTxn(inDom, outDom);
                    break;

                case SoapActionType.startnamedworkflow:
                    CCO.Workflow.StartNamedWorkflow(ref inDom, ref outDom);
                    break;

                case SoapActionType.startworkflow:
                    CCO.Workflow.StartWorkflowInternal(inDom, outDom);
                    break;

                case SoapActionType.unlockall:
                    CCO.DB.UnlockAll(outDom);
                    break;

                case SoapActionType.unlockitem:
                    CCO.LockUnlock.UnlockItem(CCO.DB.InnDatabase, CCO.XML, CCO.Cache, CCO.Variables, CCO.ErrorLookup, CCO.ServerEvents, CCO.GetItem, CCO.DeleteItem, inDom, outDom);
                    break;

                case SoapActionType.updateitem:
                    CCO.UpdateItem.UpdateItem(inDom, outDom);
                    break;

                case SoapActionType.validateuser:
                    CCO.Permissions.ValidateUser(inDom, outDom);
                    break;

                case SoapActionType.getcheckupdateinfo:
                    CCO.Permissions.GetCheckUpdateInfo(outDom);
                    break;

                case SoapActionType.validatevote:
                    CCO.Workflow.ValidateVote(inDom, outDom);
                    break;

                case SoapActionType.validateworkflowmap:
                    CCO.Workflow.ValidateWorkflowMapInternal(inDom, outDom);
                    break;

                case SoapActionType.vaultapplyitem:
                case SoapActionType.vaultapplyaml:
                    // Both vault actions share one processor built from the request, and the
                    // canonical action name tells it which one it handles.
                    VaultResponseProcessor processor = new VaultResponseProcessor(inDom);
                    processor.ProcessVaultAction(inDom, outDom, soapAction);
                    break;

                case SoapActionType.servererrortest:
                    if (securityCheck)
                    {
                        CCO.Permissions.ErrorIfNotSuperUser(soapAction);
                    }

                    CCO.Utilities.ServerErrorTest(inDom, outDom);
                    break;

                case SoapActionType.logmessage:
                    CCO.Utilities.LogMessage(inDom, outDom);
                    break;

                case SoapActionType.compilemethod:
                    CCO.ApplyItem.CompileMethod(inDom, outDom);
                    break;

                case SoapActionType.transformvaultserverurl:
                    // TransformVaultServerURL expands placeholders without the server-side
                    // operating-parameter overrides.
                    TransformVaultServerURL(inDom, outDom);
                    break;

                case SoapActionType.getitemtypeforclient:
                    CCO.GetItem.GetItemTypeForClient(inDom, outDom);
                    break;

                case SoapActionType.getformfordisplay:
                    CCO.GetItem.GetFormForDisplay(inDom, outDom);
                    break;
                case SoapActionType.getconfigurablegridmetadata:
                    CCO.GetItemGrid.GetConfigurableGridMetadata(inDom, outDom);
                    break;
                case SoapActionType.changeuserpassword:
                    ChangeUserPassword(inDom, outDom);
                    break;
                case SoapActionType.storeversionfile:
                    VersionConfig.StoreToVersionFile(CCO, inDom, outDom);
                    break;
                case SoapActionType.loadversionfile:
                    VersionConfig.LoadVersionFile(outDom);
                    break;
                case SoapActionType.deleteversionfile:
                    VersionConfig.DeleteVersionFile(outDom);
                    break;
                case SoapActionType.processreplicationqueue:
                    QueueProcessingCycle.Process(inDom, outDom);
                    break;
                case SoapActionType.replicationexecutionresult:
                    VaultResponseProcessor.Process(inDom, outDom);
                    break;
                case SoapActionType.processfiletransferresult:
                    FileTransferResultProcessor.Process(inDom, outDom);
                    break;

                default:
                    // Unknown names and members without a case end here as an 'action not
                    // supported' fault rather than an exception.
                    string errorDetail = CCO.ErrorLookup.Lookup("ApplySoapAction_ActionNotSupported", soapAction);
                    XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, errorDetail);
                    break;
            }
        }

        [SuppressMessage("Microsoft.Naming", "CA1709:IdentifiersShouldBeCasedCorrectly", MessageId = "URL")]
        public void TransformVaultServerURL(XmlDocument inDom, XmlDocument outDom)
        {
            if (inDom == null)
            {
                throw new ArgumentNullException("inDom");
            }

            if (outDom == null)
            {
                throw new ArgumentNullException("outDom");
            }

            XmlNode urlNode = inDom.SelectSingleNode("//url");
            string url = "";
            if (urlNode != null)
            {
                url = urlNode.InnerText;
            }
            // Client form: forServer false means no operating-parameter overrides are applied to
            // the computed pieces.
            string newUrl = TransformUrl(url, CCO.ContextII.ServerVariables, false);
            MakeResponseMessage(outDom, newUrl);
        }

        [Obsolete("Obsolete starting from 9.3 SP5. Use TransformUrl instead.", false)]
        public string transform_url(string inputUrl, NameValueCollection table, bool forServer)
        {
            return TransformUrl(inputUrl, table, forServer);
        }

        /// <summary>
        /// Expands $[http_prefix_server], $[http_host_server], $[http_port_server],
        /// $[http_path_server], $[http_folder_server] and their _client twins from the server
        /// variables. Without a '$' the input is returned untouched; otherwise the whole URL is
        /// lower-cased first, so '$[HTTP_HOST_SERVER]' is recognized and the rest of the URL is
        /// lower-cased too.
        /// </summary>
        public string TransformUrl(string inputUrl, NameValueCollection table, bool forServer)
        {
            if (inputUrl == null)
            {
                throw new ArgumentNullException("inputUrl");
            }

            if (table == null)
            {
                throw new ArgumentNullException("table");
            }

            if (inputUrl.IndexOf("$", StringComparison.Ordinal) < 0)
            {
                return inputUrl;
            }

            string retUrl = null;

            string script_name = table["SCRIPT_NAME"];
            string server_name = table["SERVER_NAME"];
            string server_port = table["SERVER_PORT"];
            string server_port_secure = table["SERVER_PORT_SECURE"];

            string http_host = table["HTTP_HOST"];
            string https = table["HTTPS"];
            string url = table["URL"];

            string http_prefix_server = null;
            string http_host_server = null;
            string http_port_server = null;
            string http_path_server = null;
            string http_folder_server = null;

            string http_prefix_client = null;
            string http_host_client = null;
            string http_port_client = null;
            string http_path_client = null;
            string http_folder_client = null;

            int i;
            string s;

            // Server's defaults
            http_host_server = server_name;
            if (string.Compare(server_port_secure, "0", false) == 0)
            {
                http_prefix_server = "http://";
                if (string.Compare(server_port, "80", false) != 0)
                {
                    http_port_server = ":" + server_port;
                }
                else
                {
                    http_port_server = "";
                }
            }
            else
            {
                http_prefix_server = "https://";
                if (string.Compare(server_port, "443", false) != 0)
                {
                    http_port_server = ":" + server_port;
                }
                else
                {
                    http_port_server = "";
                }
            }

            // Client's defaults
            i = http_host.IndexOf(":", StringComparison.Ordinal);
            if (i < 0)
            {
                http_host_client = http_host;
                http_port_client = "";
            }
            else
            {
                http_host_client = http_host.Substring(0, i);
                http_port_client = http_host.Substring(i + 1);
            }

            // Any HTTPS value other than 'off' is treated as secure.
            if (string.Compare(https, "off", false) == 0)
            {
                http_prefix_client = "http://";
                if (string.Compare(http_port_client, "80", false) == 0)
                {
                    http_port_client = "";
                }
                else
                {
                    http_port_client = ":" + http_port_client;
                }
            }
            else
            {
                http_prefix_client = "https://";
                if (string.Compare(http_port_client, "443", false) == 0)
                {
                    http_port_client = "";
                }
                else
                {
                    http_port_client = ":" + http_port_client;
                }
            }

            // Server's path and folder
            i = script_name.LastIndexOf("/", StringComparison.Ordinal);
            if (i > 0)
            {
                s = script_name.Substring(0, i);

                i = s.LastIndexOf("/", StringComparison.Ordinal);
                if (i > 0)
                {
                    http_path_server = s.Substring(0, i);
                    http_folder_server = s.Substring(i);
                }
                else
                {
                    http_path_server = "/";
                    http_folder_server = s.Substring(1);
                }
            }
            else
            {
                http_path_server = "/";
                http_folder_server = "";
            }

            // Client's path and folder
            i = url.LastIndexOf("/", StringComparison.Ordinal);
            if (i > 0)
            {
                s = url.Substring(0, i);

                i = s.LastIndexOf("/", StringComparison.Ordinal);
                if (i > 0)
                {
                    http_path_client = s.Substring(0, i);
                    http_folder_client = s.Substring(i);
                }
                else
                {
                    http_path_client = "/";
                    http_folder_client = s.Substring(1);
                }
            }
            else
            {
                http_path_client = "/";
                http_folder_client = "";
            }

            // Overlap defaults by server configuration
            if (forServer)
            {
                http_prefix_server = Conversions.ToString(InnovatorApplication.GetOperatingParameter(CCO.SessionII, "HTTP_PREFIX_SERVER", http_prefix_server));
                http_host_server = Conversions.ToString(InnovatorApplication.GetOperatingParameter(CCO.SessionII, "HTTP_HOST_SERVER", http_host_server));
                http_port_server = Conversions.ToString(InnovatorApplication.GetOperatingParameter(CCO.SessionII, "HTTP_PORT_SERVER", http_port_server));
                http_path_server = Conversions.ToString(InnovatorApplication.GetOperatingParameter(CCO.SessionII, "HTTP_PATH_SERVER", http_path_server));
                http_folder_server = Conversions.ToString(InnovatorApplication.GetOperatingParameter(CCO.SessionII, "HTTP_FOLDER_SERVER", http_folder_server));

                http_prefix_client = Conversions.ToString(InnovatorApplication.GetOperatingParameter(CCO.SessionII, "HTTP_PREFIX_CLIENT", http_prefix_client));
                http_host_client = Conversions.ToString(InnovatorApplication.GetOperatingParameter(CCO.SessionII, "HTTP_HOST_CLIENT", http_host_client));
                http_port_client = Conversions.ToString(InnovatorApplication.GetOperatingParameter(CCO.SessionII, "HTTP_PORT_CLIENT", http_port_client));
                http_path_client = Conversions.ToString(InnovatorApplication.GetOperatingParameter(CCO.SessionII, "HTTP_PATH_CLIENT", http_path_client));
                http_folder_client = Conversions.ToString(InnovatorApplication.GetOperatingParameter(CCO.SessionII, "HTTP_FOLDER_CLIENT", http_folder_client));
            }

            // Translate string
            retUrl = VB.Strings.LCase(inputUrl);
            retUrl = VB.Strings.Replace(retUrl, "$[http_prefix_server]", http_prefix_server, 1, -1, VB.CompareMethod.Binary);
            retUrl = VB.Strings.Replace(retUrl, "$[http_host_server]", http_host_server, 1, -1, VB.CompareMethod.Binary);
            retUrl = VB.Strings.Replace(retUrl, "$[http_port_server]", http_port_server, 1, -1, VB.CompareMethod.Binary);
            retUrl = VB.Strings.Replace(retUrl, "$[http_path_server]", http_path_server, 1, -1, VB.CompareMethod.Binary);
            retUrl = VB.Strings.Replace(retUrl, "$[http_folder_server]", http_folder_server, 1, -1, VB.CompareMethod.Binary);
            retUrl = VB.Strings.Replace(retUrl, "$[http_prefix_client]", http_prefix_client, 1, -1, VB.CompareMethod.Binary);
            retUrl = VB.Strings.Replace(retUrl, "$[http_host_client]", http_host_client, 1, -1, VB.CompareMethod.Binary);
            retUrl = VB.Strings.Replace(retUrl, "$[http_port_client]", http_port_client, 1, -1, VB.CompareMethod.Binary);
            retUrl = VB.Strings.Replace(retUrl, "$[http_path_client]", http_path_client, 1, -1, VB.CompareMethod.Binary);
            retUrl = VB.Strings.Replace(retUrl, "$[http_folder_client]", http_folder_client, 1, -1, VB.CompareMethod.Binary);
            return retUrl;
        }

        public string GetVarValue(string name, string defaultValue)
        {
            return GetVarValue(CCO.Cache, name, defaultValue);
        }

        internal static string GetVarValue(ICache cache, string name, string defaultValue)
        {
            DateTime actual;
            return GetVarValue(cache, name, null, defaultValue, out actual);
        }

        internal static string GetVarValue(ICache cache, string name, string id, string defaultValue, out DateTime actual)
        {
            // A missing variable returns defaultValue with actual set to default(DateTime);
            // otherwise the cached value and its Actual timestamp are returned.
            VarInfo var = cache.GetVarInfoFromCache(name, id);
            if (var == null)
            {
                actual = default(DateTime);
                return defaultValue;
            }
            actual = var.Actual;
            return var.Value;
        }

        public XmlDocument ApplyTemplate(string name, string action, string key, string value)
        {
            XmlDocument outDom = XML.CreateNewXMLDocument();
            XmlDocument templateDom = XML.CreateNewXMLDocument();

            // The named template is loaded with one key/value substitution and then run as the
            // given action.
            CCO.XML.LoadTemplate(templateDom, name, key, value);
            string soapAction = action;

            // Passing false skips the super-user gate in ApplySoapAction for gated actions.
            ApplySoapAction(soapAction, templateDom, outDom, false);

            return outDom;
        }

        public XmlDocument ApplyTemplate(string name, string action, string key, string value, string secondKey, string secondValue)
        {
            XmlDocument outDom = XML.CreateNewXMLDocument();
            XmlDocument templateDom = XML.CreateNewXMLDocument();

            // Same as the single-pair overload with two key/value substitutions.
            CCO.XML.LoadTemplate(templateDom, name, key, value, secondKey, secondValue);
            string soapAction = action;

            ApplySoapAction(soapAction, templateDom, outDom, false);

            return outDom;
        }

        public XmlDocument ApplyTemplate(string name, string action, string key1, string firstValue, string secondKey, string secondValue, string key3, string thirdValue)
        {
            XmlDocument outDom = XML.CreateNewXMLDocument();
            XmlDocument templateDom = XML.CreateNewXMLDocument();

            // Same again with three key/value substitutions.
            CCO.XML.LoadTemplate(templateDom, name, key1, firstValue, secondKey, secondValue, key3, thirdValue);
            string soapAction = action;

            ApplySoapAction(soapAction, templateDom, outDom, false);

            return outDom;
        }

        public void GetMappedPath(XmlDocument inDom, XmlDocument outDom)
        {
            XmlElement element = CCO.XML.GetNotNullRequestItem(inDom);
            string fileName = element.GetAttribute("path");
            // The path attribute is resolved under the base directory; an empty or missing
            // attribute yields the base directory itself.
            string mappedFileName = ServerMapPath(fileName);
            CCO.Utilities.MakeResponseMessage(outDom, mappedFileName);
        }

        internal bool ItemIsPolymorphic(XmlElement item)
        {
            ItemTypeInfo itemType = null;
            // The type name is used when present, otherwise the typeId attribute.
            if (!string.IsNullOrEmpty(item.GetAttribute("type")))
            {
                itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Name, item.GetAttribute("type"));
            }
            else
            {
                itemType = CCO.Cache.GetItemTypeFromCache(CriteriaType.Id, item.GetAttribute("typeId"));
            }
            return (itemType.Implementation_type == ImplementationType.Polymorphic);
        }

        internal static bool DoGetItemIsTrue(XmlElement xmlElement)
        {
            // Only an exact '0' counts as false; a missing attribute reads as '' and gives true.
            return !string.Equals(xmlElement.GetAttribute("doGetItem"), "0", StringComparison.Ordinal);
        }

        internal void ChangeUserPassword(XmlDocument inDom, XmlDocument outDom)
        {
            XmlElement newPassword = (XmlElement)inDom.SelectSingleNode("//" + "new_password");

            // A request without new_password gets a fault and nothing is changed.
            if (newPassword == null)
            {
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, "Required parameters are invalid");
                return;
            }

            string id = GetUserID();
            string action = "update";

            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@id", InnovatorDataType.item_, id);

            // When the current user's row exists and has no lock, the apply uses action 'edit',
            // otherwise 'update'.
            InnovatorDataSet innovatorDs = InnDatabase.ExecuteSelectCommand("SELECT [ID] FROM" + InnDatabase.GetTableName("User") + " WHERE [ID]=@id AND [LOCKED_BY_ID] IS NULL", parameters);

            if (!innovatorDs.Eof)
            {
                action = "edit";
            }

            // SecurityElement.Escape turns XML-special characters of the password into entities
            // before it is embedded in the AML.
            string resultItem = string.Format(CultureInfo.InvariantCulture, "<Item type='User' id='{0}' action='{1}'><password>{2}</password></Item>", id, action, SecurityElement.Escape(newPassword.InnerText));

            XmlDocument tempDom = CreateXMLDocument();
            tempDom.LoadXml(resultItem);
            CCO.ApplyItem.ApplyItem_Internal(tempDom, outDom);

            // Stored login info is updated only when the apply reports no non-zero fault.
            if (!XML.HasNonZeroFault(outDom))
            {
                CCO.Variables.SetUserInfo(CCO.Variables.GetLoginName(), newPassword.InnerText);
            }

            // The session is logged off whether or not the change succeeded.
            CCO.Permissions.Logoff(false, true);
        }

        internal bool startup_catchp()
        {
            bool retVal = true;
            try
            {
                // Only the exact lowercase value 'true' counts; any other value gives false, and a
                // ServerConfigException keeps the default true.
                retVal = string.Compare("true", Conversions.ToString(InnovatorApplication.GetOperatingParameter(CCO.SessionII, "catch_exceptions", "true")), false) == 0;
            }
            catch (ServerConfigException)
            {
            }

            return retVal;
        }

        internal string HTTP_GETVAR(string name)
        {
            return CCO.ContextII.GetContextVariable(name);
        }

        internal static string HTTP_GETVAR(CallContext callContext, string name)
        {
            // Looks for an HTTP_<name> server variable, i.e. a request header, then the query
            // string; the result is URL-decoded as UTF-8 and written to the trace.
            string tempReturn = callContext.Request.ServerVariables["HTTP_" + name];
            if (string.IsNullOrEmpty(tempReturn))
            {
                tempReturn = callContext.Request.QueryString[name];
            }
            tempReturn = HttpUtility.UrlDecode(tempReturn, Encoding.UTF8);

            callContext.ContextII.WriteTrace(name, "[" + tempReturn + "]");
            return tempReturn;
        }

        /// <summary>
        /// Gets ids of the items that should be processed.
        /// </summary>
        /// <param name="errorLookup"></param>
        /// <param name="item"></param>
        /// <param name="itemType"></param>
        /// <returns>
        /// String array that contains Ids of items which should be processed.
        /// </returns>
        internal string[] GetIdsToProcess(IErrorLookup errorLookup, XmlElement item, ItemTypeInfo itemType)
        {
            // Builds the criteria from the request item and defers to the overload below.
            return GetIdsToProcess(itemType, new ItemCriteria(errorLookup, item));
        }

        /// <summary>
        /// Gets ids of the items that should be processed.
        /// </summary>
        /// <param name="itemType">Class file that describes  item type.</param>
        /// <param name="itemCriteria">Class file that contains sql condition on items.</param>
        /// <returns>
        /// String array that contains Ids of items which should be processed.
        /// </returns>
        internal string[] GetIdsToProcess(ItemTypeInfo itemType, ItemCriteria itemCriteria)

        {
            // Select proper ID
            switch (itemCriteria.CriteriaType)
            {
                case ItemCriteriaType.Id:
                    // An id criterion yields just that id without a database query.
                    return new string[] { itemCriteria.ParamValue };
                case ItemCriteriaType.Where:
                    var innDatabase = InnDatabase;
                    // A where criterion queries the ids and copies them in row order.
                    InnovatorDataSet foundedDs = DB.GetItemInfoFromDatabase(innDatabase, CCO.ErrorLookup, itemType, new string[] { "id" }, itemCriteria);
                    string[] aStr = new string[foundedDs.RowsNumber];
                    for (int j = 0; j <= foundedDs.RowsNumber - 1; j++)
                    {
                        aStr[j] = Conversions.ToString(foundedDs["id"]);
                        foundedDs.MoveNext();
                    }

                    return aStr;
                case ItemCriteriaType.WhereProps:
                    // WhereProps falls through to the empty array below.
                    break;
                case ItemCriteriaType.Idlist:
                    // Retreive object Ids for processing
                    // NOTE: this format is a bit incompatible with existing Innovator format <parameter /> subitems
                    return VB.Strings.Split(itemCriteria.ParamValue, ",", -1, VB.CompareMethod.Binary);
            }

            return new string[0];
        }

        public static bool IsIdValid(string itemId, bool doThrowException)
        {
            bool isValid = false;
            // Null or any length other than 32 fails before the regex is run.
            if (itemId == null || itemId.Length != 32)
            {
                isValid = false;
            }
            else
            {
                isValid = IdRegex.IsMatch(itemId);
            }
            if (!isValid && doThrowException)
            {
                // With doThrowException an invalid id raises ArgumentException quoting the id;
                // otherwise false is returned.
                throw new ArgumentException(@"""" + itemId + @""" is not a valid id");
            }
            return isValid;
        }

        /// <summary>
        /// Maps each id in idlist to its Item of the given type in the response and re-appends
        /// those items to the result node in idlist order. With one id the first matching Item is
        /// returned without checking its id. Duplicate ids in the response make Dictionary.Add
        /// throw ArgumentException, and an id with no Item throws KeyNotFoundException.
        /// </summary>
        internal static Dictionary<string, XmlNode> OrderResult(ItemTypeInfo itemType, IList<string> idlist, XmlDocument responseDom)
        {
            XmlNodeList resultedItemList = responseDom.SelectNodes(@"/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='" + itemType.Name + "']");
            Dictionary<string, XmlNode> orderedList = new Dictionary<string, XmlNode>(idlist.Count);

            Dictionary<string, XmlNode> resultIdsDic = new Dictionary<string, XmlNode>(idlist.Count);

            if (idlist.Count == 1)
            {
                orderedList.Add(idlist[0], resultedItemList[0]);
                return orderedList;
            }

            for (int resIdx = 0; resIdx <= resultedItemList.Count - 1; resIdx++)
            {
                XmlElement resAsElement = (XmlElement)resultedItemList[resIdx];
                resultIdsDic.Add(resAsElement.GetAttribute("id"), resAsElement);
            }

            XmlElement resultNode = MakeBordersInternal(responseDom);
            for (int argidIdx = 0; argidIdx <= idlist.Count - 1; argidIdx++)
            {
                string itemId = idlist[argidIdx];
                XmlNode resultItem = resultIdsDic[itemId];
                resultNode.AppendChild(responseDom.ImportNode(resultItem, true));
                orderedList[itemId] = resultItem;
            }
            return orderedList;
        }

        /// <summary>
        /// Returns css unchanged when it fails TestCss. With no '.propName {' block one is
        /// appended: css '.a {x:1}', propName 'b' and style color=red give '.a {x:1} .b
        /// {color:red}'.
        /// </summary>
        protected internal static string SetPropertyStyleInternal(string css, string propName, string styleName, string styleValue)
        {
            if (!TestCss(css))
            {
                return css;
            }

            // Same three-group split as RemovePropertyStyle: up to '{', the block body, and the
            // rest.
            Regex regex = new Regex("(.*?\\." + propName + "[ \\t]*\\{)(.*?)(\\}.*)");
            MatchCollection matches = regex.Matches(css);
            string newStyleValue = styleName + ":" + styleValue;

            if (matches.Count == 0)
            {
                return css + " ." + propName + " {" + newStyleValue + "}";
            }

            Match matched = matches[0];
            Group tailGroup = matched.Groups[0];
            Group tailMatch = matched.Groups[2];
            Group headGroup = matched.Groups[1];

            regex = new Regex("((?:^| |\\t|;)" + styleName + "[ \\t]*:[ \\t]*).+?([ \\t]*(?:;|$))");
            string headGroupValue = headGroup.ToString();
            if (regex.IsMatch(headGroupValue))
            {
                newStyleValue = regex.Replace(headGroupValue, "$1" + styleValue + "$2");
            }
            else
            {
                if (string.Compare(VB.Strings.Trim(headGroupValue), "", false) != 0)
                {
                    newStyleValue = headGroupValue + "; " + newStyleValue;
                }
            }

            return tailGroup.ToString() + newStyleValue + tailMatch.ToString();
        }

        /// <summary>
        /// Recreates the form behind a View: reads the view's item type, type and form, purges the
        /// view and its form, generates a fresh form through FormFromItemType with a new id, and
        /// repoints PACKAGEELEMENT rows from the old form id to the new one. renameForm='1' names
        /// the new form after the item type; otherwise the old form name is kept.
        /// </summary>
        protected void RebuildViewInternal(XmlDocument inDom, XmlDocument outDom)
        {
            if (inDom == null)
            {
                throw new ArgumentNullException("inDom");
            }

            if (outDom == null)
            {
                throw new ArgumentNullException("outDom");
            }

            Cache cache = CCO.Cache;
            IVariables variables = CCO.Variables;
            IErrorLookup errorLookup = CCO.ErrorLookup;

            XmlElement itemNode = (XmlElement)inDom.SelectSingleNode("//Item[@type=\"View\"]");
            string internalErrorDetail;
            if (itemNode == null)
            {
                internalErrorDetail = errorLookup.Lookup("RebuildView_InternalError");
                XML.SetErrorMessage(outDom, FaultCodes.Aras_GeneralServerFault, internalErrorDetail, "Utilities: RebuildView: Tag <Item type=\"View\" /> expected");
                return;
            }


            string viewId = CCO.XML.GetNotEmptyId(itemNode);

            bool renameForm = false;
            if (itemNode.HasAttribute("renameForm"))
            {
                renameForm = string.Compare(itemNode.GetAttribute("renameForm"), "1", false) == 0;
            }

            InnovatorDataSet viewItems = DB.GetItemInfoFromDatabaseWithPermissionsCheck(InnDatabase, cache, variables, errorLookup
                                , cache.GetItemTypeFromCache(CriteriaType.Name, "View")
                                , new string[] { "type", "source_id", "related_id" }
                                , new ItemCriteria(errorLookup, "id", new string[] { viewId }));

            string itemtypeId = Conversions.ToString(viewItems["source_id"]);
            // viewType holds the view's related_id, which is the old form's id, and newViewType
            // holds the view's type column.
            string viewType = Conversions.ToString(viewItems["related_id"]);
            string newViewType = Conversions.ToString(viewItems["type"]);

            viewItems = DB.GetItemInfoFromDatabaseWithPermissionsCheck(InnDatabase, cache, CCO.Variables, errorLookup
                                , cache.GetItemTypeFromCache(CriteriaType.Name, "Form")
                                , new string[] { "name" }
                                , new ItemCriteria(errorLookup, "id", new string[] { viewType }));

            string formName = Conversions.ToString(viewItems["name"]);

            XmlDocument my_idom = CreateXMLDocument();
            String my_ireq = "<Item type=\"View\" id=\"" + viewId + "\" action=\"purge\" />";
            my_idom.LoadXml(my_ireq);
            // A fault from either purge stops before anything is created.
            CCO.DeleteItem.PurgeItem(my_idom, outDom, false);
            if (XML.HasAnyFault(outDom))
            {
                return;
            }
            my_ireq = "<Item type=\"Form\" id=\"" + viewType + "\" action=\"delete\" />";
            my_idom.LoadXml(my_ireq);
            CCO.DeleteItem.PurgeItem(my_idom, outDom, false);
            if (XML.HasAnyFault(outDom))
            {
                return;
            }

            ItemTypeInfo itemtype = cache.GetItemTypeFromCache(CriteriaType.Id, itemtypeId);
            string itemtypeName = itemtype.Name;

            if (renameForm)
            {
                formName = itemtypeName;
            }

            // The new form id is chosen here so the PACKAGEELEMENT update below can use it.
            string formId = CCO.Utilities.NewId();

            my_ireq = "<FormFromItemType doGetItem='1'>" +
                            "<ItemTypeId>" + itemtypeId + "</ItemTypeId>" +
                            "<ItemTypeName><![CDATA[" + itemtypeName + "]]></ItemTypeName>" +
                            "<FormName><![CDATA[" + formName + "]]></FormName>" +
                            "<ViewType><![CDATA[" + newViewType + "]]></ViewType>" +
                            "<FormId><![CDATA[" + formId + "]]></FormId>" +
                            "</FormFromItemType>";

            my_idom.LoadXml(my_ireq);
            // doGetItem='1' makes FormFromItemType return the full new form in outDom.
            FormFromItemType(my_idom, outDom);

            String my_sql = String.Format(CultureInfo.InvariantCulture, "UPDATE {0} SET element_id=@element_id WHERE  element_id=@id",
                                            InnDatabase.GetTableName("PACKAGEELEMENT"));

            InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
            parameters.Add("@element_id", InnovatorDataType.item_, formId);
            parameters.Add("@id", InnovatorDataType.item_, viewType);
            InnDatabase.ExecuteSQL(my_sql, parameters);
        }


        #region DateUtils

        internal DateTime ParseDate(ItemTypeInfo itemType, XmlElement item, string itemId, string propName, string propvalue)
        {
            DateTime tmpDate = default(DateTime);
            try
            {
                // The value is parsed as local time in the session's time zone.
                tmpDate = DateTimeConverter.ParseFromLocal(I18nSessionContext.Current.GetTimeZone(CCO.Cache), propvalue);
            }

            catch (FormatException e)
            {
                // A FormatException becomes PropertyValueFormatException naming the item type, id,
                // property and offending value.
                throw ServerExceptionFactory.Create(CCO.ErrorLookup, typeof(PropertyValueFormatException), itemType.Name
                                                    , itemId, CCO.Cache.GetPropertyInfoFromCache(itemType.Id, propName), propvalue
                                                    , item, e, CCO.GetItem);
            }

            return tmpDate;
        }

        #endregion DateUtils

        internal static void AddValueToListDictionary(IDictionary<string, List<string>> dict, string key, string value)
        {
            // Empty values and a null dictionary are ignored; adding 'a' twice and then 'b' under
            // 'k' leaves ['a','b'].
            if (string.IsNullOrEmpty(value) || dict == null)
                return;

            List<string> keyValues = new List<string>();
            if (dict.TryGetValue(key, out keyValues))
            {
                // A value already in the key's list is not added a second time.
                if (!keyValues.Contains(value))
                    keyValues.Add(value);
                return;
            }

            keyValues = new List<string>(2);
            keyValues.Add(value);
            dict.Add(key, keyValues);
        }

        internal static void AddValueToListDictionary(IDictionary<string, HashSet<string>> dict, string key, string value)
        {
            // Same rules as the list version, with the set removing duplicates itself.
            if (string.IsNullOrEmpty(value) || dict == null)
                return;

            HashSet<string> keyValues = null;
            if (!dict.TryGetValue(key, out keyValues))
            {
                keyValues = new HashSet<string>();
                dict.Add(key, keyValues);
            }

            keyValues.Add(value);
        }

        internal static bool IsRebuildKeyedNameRequired(Cache cache, ItemTypeInfo itemType)
        {
            // If there is registered action, this function has to be called
            IList<ServerEventInfo> actions = cache.GetEventFromCache(itemType.Id, "GetKeyedName");
            // True when the item type has a GetKeyedName event, when keyed_name has a pattern, or
            // when the properties feeding keyed_name are anything other than just 'id'.
            if (actions.Count > 0)
                return true;

            // If property has pattern, this function has to be called
            PropertyInfo keyNamedProperty = itemType.GetProperty(cache, "keyed_name");
            if (!string.IsNullOrEmpty(keyNamedProperty.Pattern))
                return true;

            // If properties enumeration has more than one property or the unique property is not 'id', this function has to be called
            IList<GetItemProxy.SubSelect> propsToSelect = GetPropertiesToSelect(cache, itemType);
            if (propsToSelect.Count > 0 && (propsToSelect.Count > 1 || !string.Equals("id", propsToSelect[0].Name, StringComparison.Ordinal)))
            {
                return true;
            }

            return false;
        }

        private IInnovatorDataSet GetItemsInfoFromDatabase(IInnovatorDatabase connection, IList<GetItemProxy.SelectedColumnInfo> allColumnsInfo
            , ItemTypeInfo itemType, IEnumerable<string> idlist)
        {
            XmlDocument doc = XML.CreateNewXMLDocument();
            // Builds <Item type=... idlist='id1,id2'/> so GetSelectSql produces the query for
            // exactly these columns and ids.
            doc.LoadXml("<Item type='" + itemType.Name + "' />");
            doc.DocumentElement.SetAttribute("idlist", string.Join(",", idlist));
            QueryDataInfo queryInfo = CCO.GetItem.GetSelectSql(itemType, doc.DocumentElement, false, true, allColumnsInfo, true);
            return connection.ExecuteSelectCommand(queryInfo.FromTables.ToString(), queryInfo.DbCommandParameters);
        }

        private static IList<GetItemProxy.SubSelect> GetPropertiesToSelect(Cache cache, ItemTypeInfo itemType)
        {
            IList<GetItemProxy.SubSelect> propsToSelect = null;
            // If there is registered action, then get all properties except 'keyed_name' property
            if (cache.GetEventFromCache(itemType.Id, "GetKeyedName").Count > 0)
            {
                propsToSelect = GetItemProxy.GetPropsToSelect(itemType.Name, null, null);
            }

            // If there is properties yet to recalculate keyed_name, then get all properties without 'keyed_name'
            if (propsToSelect == null || propsToSelect.Count == 0)
            {
                PropertiesList allProperties = itemType.GetProperties(cache);
                propsToSelect = new List<GetItemProxy.SubSelect>(allProperties.Count);
                for (int i = 0; i <= allProperties.Count - 1; i++)
                {
                    PropertyInfo prop = allProperties[i];
                    string propName = prop.Name;
                    // Otherwise every property with a keyed_name_order that can be read from the
                    // database is selected, except keyed_name itself.
                    if (prop.Keyed_name_order != null && prop.CanBeSelectedFromDatabase() && !string.Equals(propName, "keyed_name", StringComparison.Ordinal))
                    {
                        propsToSelect.Add(new GetItemProxy.SubSelect(propName, null));
                    }
                }
            }
            return propsToSelect;
        }

        /// <summary>
        /// Returns a keyed name for every id in idlist, defaulting to the id itself. For each row
        /// it joins the non-null values of keyed_name_order properties with spaces, lets
        /// GetKeyedName handlers rewrite the result when any exist, truncates it to keyed_name's
        /// stored length and keeps it only if non-empty. Number 'P1' and name 'Bolt' give 'P1
        /// Bolt', cut to 'P1 Bo' at stored length 5.
        /// </summary>
        private Dictionary<string, string> CalculateKeyedName(IInnovatorDatabase connection, Cache cache, ItemTypeInfo itemType, IList<string> idlist)
        {
            string itemTypeId = itemType.Id;

            // If there is not events to recalculate keyed_name, then Count will be 0
            int countOfEventsToRecalcKeyedName = cache.GetEventFromCache(itemTypeId, "GetKeyedName").Count;
            Dictionary<string, string> resultKeyedNames = new Dictionary<string, string>(idlist.Count);
            for (int i = 0; i <= idlist.Count - 1; i++)
            {
                string itemId = idlist[i];
                resultKeyedNames[itemId] = itemId;
            }

            XmlDocument itemDom = null;
            XmlElement itemNode = null;
            // An item node is built only when GetKeyedName handlers exist, and it is reused for
            // every row.
            if (countOfEventsToRecalcKeyedName > 0)
            {
                itemDom = XML.CreateNewXMLDocument("<Item/>");
                itemNode = itemDom.DocumentElement;
                itemNode.SetAttribute("type", itemType.Name);
            }

            // Get all properties presents in database
            IList<GetItemProxy.SubSelect> propsToSelect = GetPropertiesToSelect(cache, itemType);

            // If properties from event list don't exist in database, then use 'id' property instead of all
            if (propsToSelect.Count == 0)
            {
                propsToSelect = new List<GetItemProxy.SubSelect>(1);
                propsToSelect.Add(new GetItemProxy.SubSelect("id", null));
            }

            // Build actual properties list for SQL
            IList<GetItemProxy.SelectedColumnInfo> selectedColumnsInfo = CCO.GetItem.GetColumnsToSelect(itemType, propsToSelect, new List<string>(), false);
            PropertyInfo keyedNameProp = cache.GetPropertyInfoFromCache(itemType.Id, "keyed_name");
            int keyedNameMaxLength = Convert.ToInt32(keyedNameProp.Stored_length, CultureInfo.InvariantCulture.NumberFormat);

            IInnovatorDataSet itemDbInfoRs = GetItemsInfoFromDatabase(connection, selectedColumnsInfo, itemType, idlist);

            while (!itemDbInfoRs.Eof)
            {
                // Get all properties consumed by keyed_name, it helps to have adaptive keyed_name building mechanism
                List<string> keyedNameConsumedProps = new List<string>(selectedColumnsInfo.Count);
                foreach (GetItemProxy.SelectedColumnInfo colInfo in selectedColumnsInfo)
                {
                    PropertyInfo prop = colInfo.Prop;
                    string propName = prop.Name;

                    string colValue = null;
                    if (prop.Data_type == InnovatorDataType.item_)
                    {
                        // Item properties are read through the alias column returned by
                        // GetAliasForKeyedNameColumn instead of the raw column.
                        colValue = Conversions.ToString(itemDbInfoRs[((ItemPropertyInfo)prop).GetAliasForKeyedNameColumn(propName), null]);
                    }
                    else
                    {
                        colValue = Conversions.ToString(itemDbInfoRs[propName, null]);
                    }

                    if (colValue != null)
                    {
                        if (countOfEventsToRecalcKeyedName > 0)
                        {
                            // Handlers receive the raw column value of each property.
                            XML.SetItemProperty(itemNode, propName, Conversions.ToString(itemDbInfoRs[propName, null]));
                        }

                        if (prop.Keyed_name_order != null)
                        {
                            keyedNameConsumedProps.Add(colValue);
                        }
                    }
                }

                string itemId = Conversions.ToString(itemDbInfoRs["id"]);
                string typedKName = string.Join(" ", keyedNameConsumedProps);

                if (itemNode != null)
                {
                    itemNode.SetAttribute("id", itemId);
                    XML.SetItemProperty(itemNode, "keyed_name", typedKName);
                    Dictionary<XmlDocument, object> outDomsDict = new Dictionary<XmlDocument, object>();
                    outDomsDict.Add(itemDom, null);
                    // Handlers may rewrite keyed_name on the item node, which is then read back as
                    // the result.
                    CCO.ServerEvents.Execute(itemType, "GetKeyedName", EventSpecificData.None, outDomsDict, true);
                    typedKName = XML.GetNodeElement(itemNode, "keyed_name");
                }

                // Truncation is skipped when keyed_name has no stored length.
                if (keyedNameProp.Stored_length != null && typedKName.Length > keyedNameMaxLength)
                {
                    typedKName = typedKName.Substring(0, keyedNameMaxLength);
                }

                // Keyed_name should not be empty
                if (!string.IsNullOrEmpty(typedKName))
                {
                    resultKeyedNames[itemId] = typedKName;
                }

                itemDbInfoRs.MoveNext();
            }

            return resultKeyedNames;
        }

        private void RebuildKeyedName(XmlNode inDom, XmlDocument outDom)
        {
            XmlElement itemTypesElem = (XmlElement)inDom.SelectSingleNode("//ItemTypes");
            if (itemTypesElem == null)
            {
                // The request must contain an ItemTypes element whose text is a comma-separated
                // list of item type names.
                throw new TagIsNotFoundInRequestException("ItemTypes tag expected");
            }

            string itemTypes = itemTypesElem.InnerText;

            RebuildKeyedName(CCO.Cache, CCO.DB.InnDatabase, itemTypes.Split(Convert.ToChar(",", CultureInfo.InvariantCulture.NumberFormat)));
            CCO.XML.MakeResponseMessage(outDom, "ok");
        }

        internal void RebuildKeyedName(Cache cache, InnovatorDatabase connection, string[] itemTypeNames)
        {
            List<string> itemTypeIds = new List<string>();

            for (int j = 0; j <= itemTypeNames.Length - 1; j++)
            {
                // Names are trimmed, and blank entries are skipped.
                string itemTypeName = itemTypeNames[j].Trim();
                if (string.IsNullOrEmpty(itemTypeName))
                {
                    continue;
                }

                ItemTypeInfo itemTypeInfo = cache.GetItemTypeFromCache(CriteriaType.Name, itemTypeName);

                if (itemTypeInfo != null)
                {
                    if (itemTypeInfo.Implementation_type == ImplementationType.Polymorphic)
                    {
                        // A polymorphic type is replaced by its member types, and ids already
                        // listed are not added twice.
                        foreach (string id in itemTypeInfo.Morphae_related_ids)
                        {
                            if (!itemTypeIds.Contains(id))
                                itemTypeIds.Add(id);
                        }
                    }
                    else
                    {
                        if (!itemTypeIds.Contains(itemTypeInfo.Id))
                            itemTypeIds.Add(itemTypeInfo.Id);
                    }
                }
            }

            List<ItemTypeInfo> itemTypesToProceed = new List<ItemTypeInfo>();

            // If nothing resolved, including an empty or all-unknown list, every item type with a
            // table except federated ones is processed.
            if (itemTypeIds.Count == 0)
            {
                // rebuild values for all item types
                IInnovatorDataSet allItemTypesList = CCO.DB.GetAllItemTypesFromDatabase();
                while (!allItemTypesList.Eof)
                {
                    string itemTypeId = Conversions.ToString(allItemTypesList["id"]);
                    string itemTypeImplType = Conversions.ToString(allItemTypesList["implementation_type"]);
                    ItemTypeInfo itemTypeInfo = cache.GetItemTypeFromCache(CriteriaType.Id, itemTypeId);

                    if (string.Equals("federated", itemTypeImplType, StringComparison.Ordinal) || !itemTypeInfo.HasTable)
                    {
                        allItemTypesList.MoveNext();
                        continue;
                    }

                    itemTypesToProceed.Add(itemTypeInfo);
                    allItemTypesList.MoveNext();
                }
            }
            else
            {
                foreach (string idTypeName in itemTypeIds)
                {
                    itemTypesToProceed.Add(cache.GetItemTypeFromCache(CriteriaType.Id, idTypeName));
                }
            }

            foreach (ItemTypeInfo it in itemTypesToProceed)
            {
                IList<string> allItemsIds = DB.GetAllItemsFromDatabase(connection, it);
                CCO.Utilities.RebuildKeyedName(cache, connection, it, allItemsIds);
            }
        }

        internal void RebuildKeyedName(Cache cache, InnovatorDatabase connection, ItemTypeInfo itemType, IList<string> idlist)
        {
            // An empty id list does nothing, not even the keyed name calculation.
            if (idlist.Count == 0)
            {
                return;
            }

            string itemTypeTableName = connection.GetTableName(itemType);
            PropertyInfo keyedNameProp = cache.GetPropertyInfoFromCache(itemType.Id, "keyed_name");
            IDictionary<string, string> resultKeyedNames = CalculateKeyedName(connection, cache, itemType, idlist);

            string sql;

            // A single id is updated directly with one parameterized UPDATE after the pattern
            // check.
            if (idlist.Count == 1)
            {
                foreach (KeyValuePair<string, string> kvp in resultKeyedNames)
                {
                    string itemId = kvp.Key;
                    string itemKeyedName = kvp.Value;
                    TestForPatternMistmatch(CCO.ErrorLookup, itemType, keyedNameProp, itemKeyedName);
                    InnovatorDBCommandParameterCollection parameters = new InnovatorDBCommandParameterCollection();
                    parameters.Add("@kn", InnovatorDataType.string_, itemKeyedName);
                    parameters.Add("@id", InnovatorDataType.item_, itemId);
                    sql = "UPDATE " + itemTypeTableName
                          + "\r\nSET    [KEYED_NAME] = @kn " + "\r\nWHERE  [ID] = @id ";

                    connection.ExecuteSQL(sql, parameters);
                }

                return;
            }

            // The temporary table name carries a fresh id, so concurrent rebuilds use different
            // tables.
            string tmpTableName = "tmpTable_" + NewId();
            try
            {
                if (connection.TableExists(tmpTableName))
                {
                    connection.DropTable(tmpTableName);
                }
                // A temporary table is used to push all keyed names to the database at once
                // within the current transaction
                sql = "CREATE TABLE " + connection.GetDBObjectOwnerPrefix() + tmpTableName + "(id CHAR(32), CONSTRAINT pkId PRIMARY KEY (id))";
                connection.ExecuteSQL(sql);

                InnovatorDBColumn keyedNameColumn = new InnovatorDBColumn("keyed_name", InnovatorDataType.string_);
                keyedNameColumn.StoredLength = keyedNameProp.Stored_length;
                connection.AddColumn(tmpTableName, keyedNameColumn);

                // Load data into the temporary table
                DataTable table = new DataTable(tmpTableName);
                table.Locale = CultureInfo.InvariantCulture;
                table.Columns.Add("id");
                table.Columns.Add("keyed_name");
                foreach (KeyValuePair<string, string> kvp in resultKeyedNames)
                {
                    string itemId = kvp.Key;
                    string itemKeyedName = kvp.Value;
                    // Every keyed name is checked against the pattern before any row is
                    // bulk-loaded; a mismatch throws and the finally block drops the table.
                    TestForPatternMistmatch(CCO.ErrorLookup, itemType, keyedNameProp, itemKeyedName);
                    DataRow newRow = table.NewRow();
                    newRow[0] = itemId;
                    newRow[1] = itemKeyedName;
                    table.Rows.Add(newRow);
                }

                // SqlBulkCopy joins the connection's current transaction, so the loaded rows roll
                // back with it.
                using (SqlBulkCopy bcp = new SqlBulkCopy(connection.CurrentConnection, SqlBulkCopyOptions.Default, connection.CurrentTransaction))
                {
                    bcp.DestinationTableName = tmpTableName;
                    bcp.WriteToServer(table);
                }

                // Use SQL-server specific feature
                sql = "UPDATE " + itemTypeTableName + "\r\nSET    [KEYED_NAME] = tmpKeyedNameUpdateTable.keyed_name \r\nFROM   " + itemTypeTableName
                      + "\r\n       INNER JOIN " + tmpTableName + " AS tmpKeyedNameUpdateTable \r\n         ON " + itemTypeTableName
                      + ".[ID] = tmpKeyedNameUpdateTable.id ";
                // The UPDATE ... FROM join copies each keyed name onto the item row with the same
                // id.
                connection.ExecuteSQL(sql);

            }
            finally
            {
                // The temporary table is dropped even when a pattern check or the bulk copy
                // throws.
                if (connection.TableExists(tmpTableName))
                {
                    connection.DropTable(tmpTableName);
                }
            }
        }

        /// <summary>
        /// True only for a non-empty list whose entries are 32 to 34 characters long and 32 or 34
        /// after trimming.
        /// </summary>
        internal static bool IsIdListStandard(IList<string> idsList)
        {
            if (idsList == null || idsList.Count == 0)
                return false;

            for (int i = 0; i <= idsList.Count - 1; i++)
            {
                string itemId = idsList[i];
                if (string.IsNullOrEmpty(itemId) || itemId.Length < 32 || itemId.Length > 34)
                {
                    return false;
                }

                string trimmedItemId = itemId.Trim();
                if (trimmedItemId.Length != 32 && trimmedItemId.Length != 34)
                {
                    return false;
                }

                if (trimmedItemId.Length != itemId.Length)
                {
                    // Entries that lose whitespace are replaced in place: a 32-character id with
                    // one space on each side (34) becomes the bare id, while 33 characters without
                    // whitespace fail.
                    idsList[i] = trimmedItemId;
                }
            }

            return true;
        }

        #endregion
    }
}
