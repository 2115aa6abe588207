/*
 * Runs each rule's Check on one configuration, in list order, and merges the conflicts they return
 * into one new list, filling in the rule's name where a result lacks one.
 */
using System.Collections.Generic;
using Aras.IOM;

namespace Aras.IOME.ConflictDetection
{
    /// <summary>
    /// Runs each rule on the configuration and gathers the conflicts they report.
    /// </summary>
    internal class ConflictDetector
    {
        private readonly IServerConnection _connection;

        internal ConflictDetector(IServerConnection connection)
        {
            _connection = connection;
        }

        internal IList<ConflictDetectionResult> CheckForConflicts(Item configuration, IList<IConflictDetectionRule> rules)
        {
            var results = new List<ConflictDetectionResult>();
            foreach (var rule in rules)
            {
                var ruleResults = rule.Check(configuration);
                // A rule that returns null is skipped, the same as a rule that reports no
                // conflicts.
                if (ruleResults == null)
                {
                    continue;
                }
                foreach (var result in ruleResults)
                {
                    // The result object is changed in place, so the rule's own list also shows the
                    // filled-in name.
                    if (string.IsNullOrEmpty(result.RuleName))
                    {
                        result.RuleName = rule.Name;
                    }
                    results.Add(result);
                }
            }
            return results;
        }
    }
}
