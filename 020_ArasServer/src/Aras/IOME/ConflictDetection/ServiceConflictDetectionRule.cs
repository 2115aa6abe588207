using System;

namespace Aras.IOME.ConflictDetection
{
    /// <summary>
    /// A rule as the conflict detection web service receives it: the name of the server method that
    /// implements the rule.
    /// </summary>
    [Serializable]
    public class ServiceConflictDetectionRule
    {
        public string Name { get; set; }
    }
}
