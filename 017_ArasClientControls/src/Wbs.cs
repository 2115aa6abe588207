using System;
using System.Collections;
using System.Drawing;

namespace Aras.Client.Controls
{
    /// <summary>
    /// A work package of the project: its tasks and its sub-packages (the tree grid shows its
    /// label from the table). It observes its tasks, so a task added or changed from script
    /// reaches the chart.
    /// </summary>
    public class Wbs
    {
        private string id;
        private Project project;
        private ArrayList tasks = new ArrayList();
        private ArrayList subWbs = new ArrayList();

        internal Wbs(string id, string label, Project project)
        {
            this.id = id;
            this.project = project;
        }

        public string GetId()
        {
            return id;
        }

        /// <summary>
        /// Every task of this package, child tasks included.
        /// </summary>
        public ArrayList GetTasks()
        {
            return tasks;
        }

        public ArrayList GetSubWbs()
        {
            return subWbs;
        }

        public Wbs AddSubWbs(string id, string label)
        {
            Wbs wbs = new Wbs(id, label, project);
            subWbs.Add(wbs);
            return wbs;
        }

        /// <summary>
        /// A missing date (GanttChart.DateTimeNull) is worked out from the other one and the
        /// duration in days; with both missing the task has no bar.
        /// </summary>
        public Task CreateTask(string id, string label, ref DateTime start, ref DateTime end, int duration)
        {
            if (start == GanttChart.DateTimeNull && end != GanttChart.DateTimeNull)
            {
                start = end.AddDays(-duration);
            }
            else if (end == GanttChart.DateTimeNull && start != GanttChart.DateTimeNull)
            {
                end = start.AddDays(duration);
            }
            Task task = new Task(id, label, start, end, project, null);
            Add(task);
            return task;
        }

        private void Add(Task task)
        {
            if (tasks.Contains(task)) return;
            task.SetObserver(this);
            tasks.Add(task);
        }

        internal void ObjectCreated(object what)
        {
            Task task = what as Task;
            if (task != null) Add(task);
            project.Changed();
        }

        internal void ObjectChanged(object what)
        {
            project.Changed();
        }

        internal void ObjectChanged(object what, ref Color bgColor, ref Color selBgColor, ref Color textColor, ref Color selTextColor, Font font)
        {
            project.Changed();
        }

        internal void ObjectSelected(object what, bool selected)
        {
            project.Changed();
        }
    }
}
