/*
 * A single feature license carries an id, an activation key, a feature name and an enforcement
 * mode, and it exposes its restrictions and a validity check.
 */
using System.Collections.Generic;

namespace Aras.Server.Licensing
{
	internal interface IFeatureLicense
	{
        string Id { get; }
        string ActivationKey { get; }
        string FeatureName { get; }
		EnforcementMode EnforcementMode { get; }
		IEnumerable<IRestriction> GetRestrictions();
		bool IsValid();
	}
}
