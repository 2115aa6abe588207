namespace Aras.Server.Licensing
{
  /// <summary> The enforcement mode. </summary>
  internal enum EnforcementMode
  {
    /// <summary> The log. </summary>
    Log,

    /// <summary> The warning. </summary>
    Warning,

    /// <summary> The error. </summary>
    Error,

    /// <summary> The notify administrator. </summary>
    NotifyAdministrator
  }
}
