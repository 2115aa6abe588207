namespace Aras.Server.Licensing
{
  /// <summary>
  /// A licensable feature; features form a tree through ParentFeature.
  /// </summary>
  internal interface IFeature
  {
    /// <summary> Gets the name. </summary>
    /// <value> The name. </value>
    string Name { get; }

    /// <summary> Gets a value indicating whether this instance is required explicit activation. </summary>
    /// <value>
    /// <c>true</c> if this instance is required explicit activation; otherwise, <c>false</c> .
    /// </value>
    bool IsRequiredExplicitActivation { get; }
    /// <summary>
    /// Parent in the feature tree.
    /// </summary>
    IFeature ParentFeature { get; }
  }
}
