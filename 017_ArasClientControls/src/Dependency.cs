using System.Runtime.InteropServices;

namespace Aras.Client.Controls
{
    /// <summary>
    /// A dependency added by script between two tasks: the start task starts after the end task.
    /// </summary>
    [ComVisible(true), ClassInterface(ClassInterfaceType.None), Guid("A5C9CC7B-9C72-4A2D-B692-FC365982D9EA")]
    public class Dependency : IDependencyComIncoming
    {
        private Task startTask;
        private Task endTask;

        internal Dependency(Task startTask, Task endTask)
        {
            this.startTask = startTask;
            this.endTask = endTask;
        }

        public ITaskComIncoming GetStartTask()
        {
            return startTask;
        }

        public ITaskComIncoming GetEndTask()
        {
            return endTask;
        }
    }
}
