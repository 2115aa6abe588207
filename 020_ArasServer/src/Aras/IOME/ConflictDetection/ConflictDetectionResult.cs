using System;

namespace Aras.IOME.ConflictDetection
{
    /// <summary>
    /// A conflict found by a rule: the rule, the item it concerns and the message for the user.
    /// </summary>
    [Serializable]
    public class ConflictDetectionResult
    {
        public string RuleName { get; set; }

        public string ItemId { get; set; }

        public string Message { get; set; }
    }
}
