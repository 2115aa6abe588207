using System.Collections.Generic;

namespace Aras.Server.Licensing
{
  /// <summary> The <see cref="IFeatureLicense"/> interface. </summary>
  internal interface IFeatureLicense
  {
    /// <summary>Gets the identifier.</summary>
    /// <returns>The id.</returns>
    string Id { get; }

    /// <summary>Gets the activation key.</summary>
    /// <returns>The activation key.</returns>
    string ActivationKey { get; }

    /// <summary>Determines whether [is valid]</summary>
    /// <returns>[is valid].</returns>
    bool IsValid();

    /// <summary>Gets the feature name.</summary>
    /// <returns>The feature name.</returns>
    string FeatureName { get; }

    /// <summary>Gets the restrictions.</summary>
    /// <returns>The restrictions.</returns>
    IEnumerable<IRestriction> GetRestrictions();

    /// <summary>Gets the restrictions enforcement mode.</summary>
    /// <returns>The enforcement mode.</returns>
    EnforcementMode EnforcementMode { get; }
  }
}
