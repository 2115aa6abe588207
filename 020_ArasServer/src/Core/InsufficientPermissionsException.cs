/*
 * Exception for a denied permission, with the Server.InsufficientPermissionsException fault code.
 * It carries a FailedPermissionDetails, so the fault detail names the permission type, the item
 * type and the id.
 */
using System;
using System.Xml;
using System.Runtime.Serialization;

namespace Aras.Server.Core
{
  [System.Serializable()]
  public class InsufficientPermissionsException : InnovatorServerException
  {
    internal InsufficientPermissionsException(string faultString, IExceptionDetail failedPermissions) : base(new System.Xml.XmlQualifiedName("Server.InsufficientPermissionsException", "SOAP-ENV"), faultString, failedPermissions) { }

    /// <summary>
    /// Looks up the localized message under this class's key and passes the permission's readable
    /// name as the argument. For example, can_change_access gives "change access" and can_discover
    /// gives the enum name.
    /// </summary>
    internal static InsufficientPermissionsException Create(IErrorLookup errLookup, FailedPermissionDetails permissionDetails)
    {
      var faultString = errLookup.Lookup("Aras.Server.Core.InsufficientPermissionsException",
        permissionDetails.PermissionTypeToString);
      return new InsufficientPermissionsException(faultString, permissionDetails);
    }

    /// <summary>
    /// For callers that already hold a formatted message; no lookup is made.
    /// </summary>
    internal static InsufficientPermissionsException Create(string faultString, FailedPermissionDetails permissionDetails)
    {
      return new InsufficientPermissionsException(faultString, permissionDetails);
    }

    public InsufficientPermissionsException()
    {
    }

    protected InsufficientPermissionsException(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context)
      : base(info, context)
    {
    }

    public InsufficientPermissionsException(string message, System.Exception innerException)
      : base(message, innerException)
    {
    }

    public InsufficientPermissionsException(string message)
      : base(message)
    {
    }
  }
}
