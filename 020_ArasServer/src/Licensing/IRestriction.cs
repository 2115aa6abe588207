namespace Aras.Server.Licensing
{
  /// <summary> The <see cref="IRestriction"/> interface. </summary>
  internal interface IRestriction
  {
    /// <summary>Determines whether [is valid].</summary>
    /// <returns>The is valid restriction state.</returns>
    bool Complete();
  }
}
