using System.Collections.Generic;
using Aras.IOM;

namespace Aras.IOME.ConflictDetection
{
    /// <summary>
    /// Checks a configuration (an item with its structure) against conflict detection rules.
    /// </summary>
    internal interface IConflictDetectionService
    {
        IList<ConflictDetectionResult> CheckForConflicts(Item configuration, IList<ServiceConflictDetectionRule> rules);
    }
}
