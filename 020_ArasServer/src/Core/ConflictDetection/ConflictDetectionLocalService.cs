/*
 * Checks a configuration item against conflict detection rules in-process. Each incoming rule is
 * resolved by name to a server method, compiled and instantiated as a LocalConflictDetectionRule.
 * The resulting list goes to a ConflictDetector built on a connection over the current call
 * context.
 */
namespace Aras.Server.Core.ConflictDetection
{
    using System;
    using System.Collections.Generic;
    using Aras.IOM;
    using Aras.IOME;
    using Aras.IOME.ConflictDetection;

    internal class ConflictDetectionLocalService : IConflictDetectionService
    {
        public IList<ConflictDetectionResult> CheckForConflicts(
            Item configuration,
            IList<ServiceConflictDetectionRule> rules)
        {
            var cc = InnovatorServerContext.Current.CCO;
            var conn = new IOMConnection(cc);
            var conflictDetector = new ConflictDetector(conn);
            var localRules = GetLocalRuleByServiceRule(rules);
            var results = conflictDetector.CheckForConflicts(configuration, localRules);
            return results;
        }

        /// <summary>
        /// Each rule name must be non-null and name a method the cache knows; either failure throws
        /// InvalidOperationException. The compiled type is built through a constructor taking an
        /// IOMConnection and the rule name, and the cast throws unless it derives from
        /// LocalConflictDetectionRule. An empty rule list gives an empty list.
        /// </summary>
        private static IList<IConflictDetectionRule> GetLocalRuleByServiceRule(
            IEnumerable<ServiceConflictDetectionRule> rules)
        {
            var localRules = new List<IConflictDetectionRule>();
            var cc = InnovatorServerContext.Current.CCO;
            var evaluator = new Evaluator(cc);
            foreach (var rule in rules)
            {
                if (rule.Name == null)
                    throw new InvalidOperationException("ServiceConflictDetectionRule.Name can't be null");
                var methodId = cc.Cache.GetMethodIdByNameFromCache(rule.Name);
                if (string.IsNullOrEmpty(methodId))
                {
                    var msg = cc.ErrorLookup.Lookup("ExecuteMethodByName_methodNotFound", rule.Name);
                    throw new InvalidOperationException(msg);
                }

                var type = evaluator.DoCompile(methodId);
                var localRule = (LocalConflictDetectionRule)Activator.CreateInstance(type, new IOMConnection(cc), rule.Name);
                localRules.Add(localRule);
            }

            return localRules;
        }
    }
}
