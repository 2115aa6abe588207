/*
 * Sends notification mail to the users behind an Innovator identity, and either hands the message
 * to SMTP or writes it to a text file. The external and Ex entry points take an email item and a
 * context item, resolve the sender's login name and fill subject and bodies by substitution. The
 * substitution source is either the context item or the results of a query string.
 * SendEmailToIdentity_internal then walks identity membership recursively and builds one
 * MailMessage for each alias user it reaches. SetupSmtpMailServerAndSend does the delivery, driven
 * by the email_debug_option operating parameter and the SMTP address in the server configuration.
 */
using System;
using System.Collections;
using System.IO;
using System.Net.Mail;
using System.Text;
using System.Xml;
using Aras.VisualBasic.CompilerServices;
using Strings = Microsoft.VisualBasic.Strings;

namespace Aras.Server.Core
{
    public class Email : CCProxy
    {
        /// <summary>
        /// Services are copied from the call context once, in the constructor, and are shared by
        /// every method of the instance.
        /// </summary>
        IXml xml;
        IGetItemProxy getItem;
        IVariables variables;
        IDatabase Db;
        ILogger logger; 
        IInnovatorSession session;
        IUtilities utilities;
        IErrorLookup errorLookup;
        ITransformation transformation;

        internal Email(CallContext callContext)
            : base(callContext)
        {
            xml = callContext.XML;
            getItem = callContext.GetItem;
            variables = callContext.Variables;
            Db = callContext.DB;
            logger = callContext.Logger;
            session = callContext.SessionII;
            utilities = callContext.Utilities;
            errorLookup = callContext.ErrorLookup;
            transformation = callContext.Transformation;
        }

        /// <summary>
        /// This sends an email to the users that are members of this to_identity. identity.
        /// Dom(itemDom) must be an AML of the form:
        ///	    <Item type="Email Message" action="MTMAIL.do_it" id="wwww">...</Item>   
        ///	    <___aras_email_identity_name___>xxxxx</___aras_email_identity_name___>
        ///	    <___aras_email_item___><Item type="yyyy" id="zzz">...</Item></___aras_email_item___>|   
        /// If there is a query string, it is applied and its result items are used for the substitutions; otherwise the item is used.
        /// </summary>
        /// <param name = "itemDom">an AML document.</param>
        /// <param name = "responseDom">MT mail system message.</param>
        [Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#"), System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#")]
        public void SendEmailExternal(ref XmlDocument itemDom, ref XmlDocument responseDom)
        {
            SendEmailExternalImplementation(itemDom, responseDom);
        }

        /// <summary>
        /// Unpacks the request AML: the identity name and the email item are both carried as
        /// children of the request item. A missing piece writes a general server fault into
        /// responseDom and returns without sending anything.
        /// </summary>
        internal void SendEmailExternalImplementation(XmlDocument itemDom, XmlDocument responseDom)
        {
            XmlElement item = this.xml.GetNotNullRequestItem(itemDom);
            string identityName = null;
            identityName = XML.GetNodeElement(item, "___aras_email_identity_name___");
            if (identityName == null)
            {
                var msg = errorLookup.Lookup("SendEmail_identityNotInDom");
                XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, msg, "Identity name not found in Dom"); return;
            }

            // The XPath compares the type attribute literally and case-sensitively, so only an
            // Item whose type is exactly 'EMail Message' inside the wrapper is accepted.
            XmlElement email = (XmlElement)item.SelectSingleNode("___aras_email_item___/Item[@type='EMail Message']");
            if (email == null)
            {
                var msg = errorLookup.Lookup("SendEmail_emailNotInDom");
                XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, msg, "EMail Message not found in Dom");
                return;
            }
            // The wrapper is detached before the item is passed on, because SendEmailExInternal
            // uses the item as the substitution source and the email item would otherwise travel
            // inside it.
            item.RemoveChild(item.SelectSingleNode("___aras_email_item___"));

            SendEmailExInternal(item, email, identityName, responseDom);
        }

        /// <summary>
        /// This sends an email to the users that are members of this to_identity. identity.
        /// The <see cref = "SendEmailExternal" /> method takes the email from its "___aras_email_item___" child.
        /// If there is a query string, it is applied and its result items are used for the substitutions; otherwise the item is used.
        /// </summary>
        /// <param name = "responseDom">MT mail system message.</param>
        [Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#"), System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#"), System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "2#")]
        public void SendEmailEx(ref XmlElement item, ref XmlElement email, string identityName, ref XmlDocument responseDom)
        {
            SendEmailExInternal(item, email, identityName, responseDom);
        }

        /// <summary>
        /// Reads the email fields and resolves the sender. It builds an &lt;AML&gt; source document
        /// and substitutes into the query string, the bodies and the subject. It then sends to the
        /// resolved system identity and writes "Ok." into responseDom. An early error leaves a
        /// fault in responseDom and returns; errors raised during delivery are thrown rather than
        /// reported.
        /// </summary>
        internal void SendEmailExInternal(XmlElement item, XmlElement email, string identityName, XmlDocument responseDom)
        {
            XmlDocument sourceDom = XML.CreateNewXMLDocument();
            //Get all the busy details
            string subject = XML.GetNodeElement(email, "subject");
            string plainBody = XML.GetNodeElement(email, "body_plain");
            string htmlBody = XML.GetNodeElement(email, "body_html");
            string fromUser = XML.GetNodeElement(email, "from_user");
            string qString = XML.GetNodeElement(email, "query_string");

            IInnovatorDatabase db = this.Db.InnDatabase;
            var ds = default(InnovatorDataSet);
            var parameters = new InnovatorDBCommandParameterCollection();
            // from_user holds a User id here; it is turned into a login_name because
            // SendEmailToIdentity_internal looks the sender up by login_name.
            parameters.Add("@id", InnovatorDataType.item_, fromUser);

            string sqn = "SELECT login_name FROM " + db.GetTableName("USER") + " WHERE id=@id";
            ds = db.ExecuteSelectCommand(sqn, parameters);
            // No matching row means a fault and an early return. A row with a null login_name
            // leaves fromUser holding the id, which the later login_name lookup will then not
            // match.
            if (!ds.Eof)
            {
                if (!(ds.IsNull("login_name")))
                {
                    fromUser = Conversions.ToString(ds["login_name"]);
                }
            }
            else
            {
                var msg = errorLookup.Lookup("SendEmail_UserNotFound");
                XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, msg, "Sender User " + fromUser + "not found");
                return;
            }

            // The query string is first run through substitution against the context item, so it
            // can embed values of the item that triggered the mail.
            if (Operators.CompareString(qString, "", false) != 0)
            {
                sourceDom.LoadXml("<AML />");
                sourceDom.DocumentElement.AppendChild(sourceDom.ImportNode(item, true));
                qString = transformation.Substitution(qString, true, "AML", sourceDom.DocumentElement);
            }

            // Reloading resets sourceDom, discarding the copy of the item that was used only for
            // the query-string substitution.
            sourceDom.LoadXml("<AML />");
            if (Operators.CompareString(qString, "", false) != 0)
            {
                //apply this Q-String to the attached item
                XmlDocument qDom = XML.CreateNewXMLDocument();
                XmlDocument responseDom2 = XML.CreateNewXMLDocument();
                qDom.LoadXml("<AML>" + qString + "</AML>");
                // Any fault from applying the query is reported with a looked-up generic message;
                // the fault text from responseDom2 is not passed on.
                utilities.ApplyAML(qDom, responseDom2);
                if (XML.HasNonZeroFault(responseDom2))
                {
                    var msg = errorLookup.Lookup("SendEmail_ApplyQStringFailed");
                    XML.SetErrorMessage(responseDom, FaultCodes.Aras_GeneralServerFault, msg);
                    return;
                }

                XmlElement rItem = null;
                // Every returned Item is copied under the <AML> root. With zero results the root
                // stays empty, and the later substitutions run against no items at all.
                foreach (XmlElement tempItem in responseDom2.SelectNodes("//Result/Item"))
                {
                    rItem = tempItem;
                    sourceDom.DocumentElement.AppendChild(sourceDom.ImportNode(rItem, true));
                }
            }
            else
            {
                //use the item.
                sourceDom.DocumentElement.AppendChild(sourceDom.ImportNode(item, true));
            }
            // Each of the three texts is substituted only when non-empty, all against the same
            // sourceDom.
            if (Operators.CompareString(htmlBody, "", false) != 0)
            {
                //apply the items to the htmlBody
                htmlBody = transformation.Substitution(htmlBody, true, "AML", sourceDom.DocumentElement);
            }
            if (Operators.CompareString(plainBody, "", false) != 0)
            {
                //apply the items to the plainBody
                plainBody = transformation.Substitution(plainBody, true, "AML", sourceDom.DocumentElement);
            }
            if (Operators.CompareString(subject, "", false) != 0)
            {
                //apply the items to the subject
                subject = transformation.Substitution(subject, true, "AML", sourceDom.DocumentElement);
            }

            // GetSystemIdentity maps the given name, with the context item, to the identity name
            // used by the recursive send. "Ok." is written even if that send returned early
            // without mailing anyone.
            identityName = Conversions.ToString(utilities.GetSystemIdentity(identityName, item));
            SendEmailToIdentityInternal(identityName, subject, plainBody, htmlBody, fromUser);
            xml.MakeResponseMessage(responseDom, "Ok.");
        }

        /// <summary>
        /// Send plainBody e-mail message to users that belongs to identity by given identity. 
        /// Recursively call itself if identity are nested. It's not suggested to use this method for complex usage. Use Email class (in server.dll) instead.
        /// </summary>
        /// <param name = "toIdentity">key of identity whose member should recieve the message</param>
        /// <param name = "subject">subject of the message to send</param>
        /// <param name = "body">body of the message to send</param>
        /// <param name = "fromUser">sender</param>
        [Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#"), System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#"), System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "2#"), System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "3#")]
        public void SendEmailToIdentity(ref string toIdentity, ref string subject, ref string body, ref string fromUser)
        {
            // Plain-text only: the HTML body is passed as "", and a fresh visited table starts the
            // recursion.
            Hashtable dict = new Hashtable();
            SendEmailToIdentity_internal(toIdentity, subject, body, "", fromUser, dict);
        }

        /// <summary>
        /// Send plainBody e-mail message to users that belongs to identity by given identity. 
        /// Recursively call itself if identity are nested. It's not suggested to use this method for complex usage. Use Email class (in server.dll) instead.
        /// </summary>
        /// <param name = "toIdentity">key of identity whose member should recieve the message</param>
        /// <param name = "subject">subject of the message to send</param>
        /// <param name = "plainBody">plainBody of the message to send</param>
        /// <param name = "htmlBody">HTML body of the message to send</param>
        /// <param name = "fromUser">sender</param>
        [Obsolete("Obsolete since 9.3 SP6. Do not use in core.", false)]
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "0#"), System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "1#"), System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "3#"), System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "2#"), System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1045:DoNotPassTypesByReference", MessageId = "4#")]
        public void SendEmailToIdentityEx(ref string toIdentity, ref string subject, ref string plainBody, ref string htmlBody, ref string fromUser)
        {
            SendEmailToIdentityInternal(toIdentity, subject, plainBody, htmlBody, fromUser);
        }

        internal void SendEmailToIdentityInternal(string toIdentity, string subject, string plainBody, string htmlBody, string fromUser)
        {
            // A new table for each top-level call, so identities visited in an earlier send do not
            // block this one.
            Hashtable dict = new Hashtable();
            SendEmailToIdentity_internal(toIdentity, subject, plainBody, htmlBody, fromUser, dict);
        }

        /// <summary>
        /// Sends to one identity. An alias identity gets a single mail to the User behind the
        /// Alias; a group identity recurses into every member identity. dict carries the names
        /// already visited across the whole recursion. The sender is looked up again on every call,
        /// so a sender without an email address makes every level return silently.
        /// </summary>
        private void SendEmailToIdentity_internal(string to_identity, string subject, string body, string html_body, string from_user, Hashtable dict)
        {
            // Guards against cycles and duplicates. For example, with group A having members B
            // (alias) and C, and C containing A: the visited names become {A}, then {A,B}, and B
            // is mailed; then {A,B,C}, and the recursion into A stops here.
            if (dict.Contains(to_identity)) return;
            dict.Add(to_identity, to_identity);

            XmlDocument itemDom = XML.CreateNewXMLDocument();
            XmlDocument responseDom = XML.CreateNewXMLDocument();

            // get current user's email address and user name
            XmlElement item = itemDom.CreateElement("Item");
            itemDom.AppendChild(item);
            item.SetAttribute("type", "User");
            item.SetAttribute("select", "email,first_name,last_name");
            // With no from_user the current session user is the sender; otherwise the User is
            // matched by login_name.
            if (string.IsNullOrEmpty(from_user)) item.SetAttribute("id", variables.GetUserID());
            else XML.SetItemProperty(item, "login_name", from_user);
            getItem.GetItemInternal(itemDom, responseDom);
            XmlElement emailGetter = (XmlElement)responseDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='User']");
            // A missing sender or an empty email address ends the call quietly, with no mail and
            // no error.
            if (emailGetter == null) return;
            string fromUser = XML.GetNodeElement(emailGetter, "email");
            if (fromUser == null || fromUser.Length == 0) return;
            string fromUserName = XML.GetNodeElement(emailGetter, "first_name") + " " + XML.GetNodeElement(emailGetter, "last_name");
            emailGetter = null;

            // get recipient user
            itemDom.RemoveAll();
            responseDom.RemoveAll();
            item = (XmlElement)itemDom.AppendChild(itemDom.CreateElement("Item"));
            item.SetAttribute("type", "Identity");
            item.SetAttribute("select", "id, is_alias");
            XML.SetItemProperty(itemDom.DocumentElement, "name", to_identity);
            getItem.GetItemInternal(itemDom, responseDom);

            if (XML.HasAnyFault(responseDom)) return;

            XmlElement identityInfo = (XmlElement)responseDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='Identity']");

            // is_alias "1" marks an identity that stands for exactly one user and is mailed
            // directly; any other value is treated as a group whose members are expanded.
            if (Operators.CompareString(XML.GetNodeElement(identityInfo, "is_alias"), "1", false) == 0)
            {
                // Finds the Alias relationship whose related_id is this identity and pulls the
                // email and name of its source User in the same request.
                itemDom.LoadXml("<Item type='Alias' select='source_id(email,first_name,last_name)'><related_id>" + identityInfo.GetAttribute("id") + "</related_id></Item>");
                responseDom.RemoveAll();
                getItem.GetItemInternal(itemDom, responseDom);


                XmlElement aliasGetter = (XmlElement)responseDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='Alias']/source_id/Item[@type='User']");
                if (aliasGetter == null) return;
                string toUser = XML.GetNodeElement(aliasGetter, "email");
                // Unlike the sender check, a recipient without an email address rolls back the
                // transactions and throws.
                if (toUser == null || toUser.Length == 0)
                {
                    utilities.RollbackTransactionsAndThrowException("Email address for to_identity not found or invalid");
                    return;
                }
                string toUserName = XML.GetNodeElement(aliasGetter, "first_name") + " " + XML.GetNodeElement(aliasGetter, "last_name");
                MailAddress oFrom = new MailAddress(fromUser, fromUserName, System.Text.Encoding.UTF8);
                MailAddress oTo = new MailAddress(toUser, toUserName, System.Text.Encoding.UTF8);
                using (MailMessage msg = new MailMessage(oFrom, oTo))
                {
                    msg.Subject = subject;

                    // Body choice: HTML only gives an HTML body; plain only gives a plain body;
                    // both give an HTML body plus a plain-text alternate view; neither gives an
                    // empty plain body.
                    if (string.IsNullOrEmpty(body))
                    {
                        if (Operators.CompareString(html_body, "", false) != 0)
                        {
                            msg.IsBodyHtml = true;
                            msg.Body = html_body;
                        }
                        else
                        {
                            msg.IsBodyHtml = false;
                            msg.Body = "";
                        }
                    }
                    else
                        //both values are Not "", Both fields provided
                        if (Operators.CompareString(html_body, "", false) != 0)
                    {
                        msg.IsBodyHtml = true;
                        msg.Body = html_body;

                        // The plain text rides along as an alternate view, so clients that cannot
                        // show HTML can fall back to it.
                        AlternateView PlainViewBody = AlternateView.CreateAlternateViewFromString(body);

                        //add the TextView
                        msg.AlternateViews.Add(PlainViewBody);
                    }
                    else
                    {
                        msg.IsBodyHtml = false;
                        msg.Body = body;
                    }

                    msg.BodyEncoding = System.Text.Encoding.UTF8;
                    SetupSmtpMailServerAndSend(msg);
                }
            }
            else
            {
                // Group identity: one request returns the identity with its Member relationships
                // and each member identity's name, which are the keys the recursion and the dict
                // use.
                itemDom.LoadXml("<Item type='Identity' select='id'><name/><Relationships><Item type='Member' action='get' select='related_id(name)' isCriteria='0'/></Relationships></Item>");
                XML.SetItemProperty(itemDom.DocumentElement, "name", to_identity);
                responseDom.RemoveAll();
                getItem.GetItemInternal(itemDom, responseDom);
                if (XML.HasAnyFault(responseDom)) return;
                identityInfo = (XmlElement)responseDom.SelectSingleNode("/*[local-name()='Envelope' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/*[local-name()='Body' and (namespace-uri()='http://schemas.xmlsoap.org/soap/envelope/' or namespace-uri()='')]/Result/Item[@type='Identity']");
                if (identityInfo == null) return;
                // Recursion passes the original from_user and the shared dict, so each member
                // identity is handled at most once per top-level send.
                foreach (XmlElement identityItem in identityInfo.SelectNodes("Relationships/Item[@type='Member']/related_id/Item[@type='Identity']"))
                {
                    identityInfo = identityItem;
                    to_identity = XML.GetNodeElement(identityInfo, "name");
                    // try to send e-mail to all identities through recursive call
                    // check if dict contains the given identity
                    SendEmailToIdentity_internal(to_identity, subject, body, html_body, from_user, dict);
                }
            }
        }

        [Obsolete("Obsolete starting from 9.3 SP5. Use SetupSmtpMailServerAndSend instead.", false)]
        public void setup_smtpmail_server_and_send(MailMessage msg) => SetupSmtpMailServerAndSend(msg);

        /// <summary>
        /// Delivers one prepared message. Depending on email_debug_option, it either writes a text
        /// file into the temp folder or sends through an SmtpClient built from the server config. A
        /// send failure is reduced to its base exception's message and turned into a
        /// rollback-and-throw.
        /// </summary>
        public void SetupSmtpMailServerAndSend(MailMessage msg)
        {
            if (msg == null)
                throw new ArgumentNullException("msg");

            // The option defaults to "send" when the operating parameter is absent; only the
            // values "supress" and "file" divert mail to disk.
            string emailDebugMode = Conversions.ToString(InnovatorApplication.GetOperatingParameter(session, "email_debug_option", "send"));

            if (logger.debuglogp())
            {
                // Debug logging lists every To address, but From alone stands for the sender side.
                string msgFrom = msg.From.DisplayName + " <" + msg.From.Address + ">";
                string msgTo = string.Empty;
                foreach (MailAddress toUser in msg.To)
                {
                    msgTo += toUser.DisplayName + " <" + toUser.Address + ">; ";
                }
                logger.debuglog("email(" + emailDebugMode + ")", "FROM={" + msgFrom + "} TO={" + msgTo + "} SUBJECT={" + msg.Subject + "}");
            }

            // The literal "supress" is compared exactly as written; in both modes no SMTP
            // connection is made.
            if (Operators.CompareString(emailDebugMode, "supress", false) == 0 || Operators.CompareString(emailDebugMode, "file", false) == 0)
            {
                //Create file and write the email to it
                string tempFolder = InnovatorApplication.GetTempFolder(session, Utilities.ServerMapPath("temp"));
                // The name is the local time as yyyy-MM-dd-HH-mm-ss-ff, then "-", a new id and
                // ".txt". The id keeps two mails written within the same hundredth of a second
                // from sharing a file.
                string logPath = tempFolder + "\\" + DateTime.Now.ToString("yyyy-MM-dd-HH-mm-ss-ff", System.Globalization.DateTimeFormatInfo.InvariantInfo) + "-" + utilities.NewId() + ".txt";
                logger.debuglog("file", logPath);
                using (StreamWriter oFileStream = new StreamWriter(logPath))
                {
                    oFileStream.Write("TO: ");
                    oFileStream.Write(msg.To);
                    oFileStream.Write("\r\n");
                    oFileStream.Write("FROM: ");
                    oFileStream.Write(msg.From);
                    oFileStream.Write("\r\n");
                    oFileStream.Write("SUBJECT: ");
                    oFileStream.Write(msg.Subject);
                    oFileStream.Write("\r\n");
                    // Only Body is written, so for a message with both bodies the file holds the
                    // HTML and not the plain alternate view.
                    oFileStream.Write(msg.Body);
                }
            }
            else
            {
                // retrieve smptmail server from config file
                InnovatorServerConfig config = InnovatorServerConfig.GetServerConfig();
                string mailServerAddress = config.GetSmtpServerInfo().GetSmtpServerAddress();
                SmtpClient oSMTP = null;
                try
                {
                    try
                    {
                        // The server address "queue", in any letter case, switches to the IIS
                        // pickup directory instead of a named SMTP host.
                        if (Operators.CompareString(Strings.LCase(mailServerAddress), "queue", false) != 0)
                        {
                            oSMTP = new SmtpClient(mailServerAddress);
                        }
                        else
                        {
                            oSMTP = new SmtpClient();
                            oSMTP.DeliveryMethod = SmtpDeliveryMethod.PickupDirectoryFromIis;
                        }
                        oSMTP.Send(msg);
                    }
                    catch (Exception ex)
                    {
                        // GetBaseException unwraps nested SMTP errors, so the rollback message
                        // carries the innermost cause.
                        ex = ex.GetBaseException();
                        utilities.RollbackTransactionsAndThrowException(ex.Message);
                    }
                }
                finally
                {
                    // The client is disposed in finally, so it is released whether Send succeeds
                    // or the rollback throws.
                    if (oSMTP != null) oSMTP.Dispose();
                }
            }
        }
    }
}
