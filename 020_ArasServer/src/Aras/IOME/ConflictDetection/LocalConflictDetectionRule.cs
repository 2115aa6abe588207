using System.Collections.Generic;
using Aras.IOM;

namespace Aras.IOME.ConflictDetection
{
    /// <summary>
    /// Base of the rules written as server methods: the compiled method type derives from it and is
    /// built with the connection of the request and the rule name.
    /// </summary>
    public abstract class LocalConflictDetectionRule : IConflictDetectionRule
    {
        protected LocalConflictDetectionRule(IServerConnection connection, string name)
        {
            this.Connection = connection;
            this.Name = name;
        }

        protected IServerConnection Connection { get; private set; }

        public string Name { get; private set; }

        public abstract IList<ConflictDetectionResult> Check(Item configuration);
    }
}
