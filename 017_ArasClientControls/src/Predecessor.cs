namespace Aras.Client.Controls
{
    /// <summary>
    /// A link from a task to the task it follows, as the predecessor column gives it ("12FS").
    /// </summary>
    internal class Predecessor
    {
        internal enum Type
        {
            FinishToStart,
            StartToStart,
            StartToFinish,
            FinishToFinish
        }

        internal Predecessor(Type precedence, Task task)
        {
            Precedence = precedence;
            Task = task;
        }

        internal Type Precedence { get; private set; }

        internal Task Task { get; private set; }
    }
}
