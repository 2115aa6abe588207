/*
 * Plain data holder for one email's sender, identity, subject and bodies.
 */
namespace Aras.Server.Core
{
  internal class WorkflowEmail
  {
    internal string FromUser;
    internal string HtmlBody;
    internal string IdentityName;
    internal string PlainBody;
    internal string Subject;
  }
}
