using System.Collections.Generic;
using Aras.IOM;

namespace Aras.IOME.ConflictDetection
{
    /// <summary>
    /// One conflict detection rule: it reports the conflicts it finds in a configuration.
    /// </summary>
    public interface IConflictDetectionRule
    {
        string Name { get; }

        IList<ConflictDetectionResult> Check(Item configuration);
    }
}
