using System;
using System.Collections;
using System.Drawing;
using System.Globalization;

namespace Aras.Client.Controls
{
    /// <summary>
    /// The project the control shows: its work breakdown (WBS) with their tasks, the chart's time
    /// unit, and the colours, fonts and formats the chart draws with.
    /// </summary>
    public class Project
    {
        private ArrayList wbsList = new ArrayList();
        private Times_Fields delta = Times_Fields.DAY;
        private Color backgroundColor = Color.White;
        private Color color = Color.DarkGray;
        private Color gridColor = Color.DarkGray;
        private Color weekendColor = Color.LightGray;
        private Color dependencyColor = Color.Blue;
        private Color barColor = Color.DarkGray;
        private Color progressColor = Color.Blue;
        private Color calendarColor = Color.Black;
        private Font font = SystemFonts.DefaultFont;
        private Font calendarFont = SystemFonts.DefaultFont;
        private string calendarFormat = "MM/dd/yy";
        private string[] columnTitles = new string[0];

        /// <summary>
        /// The chart that draws this project, told when the model changes.
        /// </summary>
        internal GanttChart Chart;

        public Wbs CreateWbs(string id, string label)
        {
            Wbs wbs = new Wbs(id, label, this);
            wbsList.Add(wbs);
            return wbs;
        }

        /// <summary>
        /// The top-level WBS; each holds its sub-WBS.
        /// </summary>
        public ArrayList GetAllWbs()
        {
            return wbsList;
        }

        /// <summary>
        /// Finds a task by the number in its "num" field, in any WBS of the project.
        /// </summary>
        public Task GetTaskByNumber(int number)
        {
            Task task = FindTask(wbsList, number.ToString(CultureInfo.InvariantCulture));
            if (task == null)
            {
                throw new ArgumentException("No task has the number " + number, "number");
            }
            return task;
        }

        private static Task FindTask(ArrayList wbsList, string number)
        {
            foreach (Wbs wbs in wbsList)
            {
                foreach (Task t in wbs.GetTasks())
                {
                    if (t.GetNum() != null && t.GetNum().Trim() == number) return t;
                }
                Task found = FindTask(wbs.GetSubWbs(), number);
                if (found != null) return found;
            }
            return null;
        }

        /// <summary>
        /// Formats a date with the display format, a Java-style pattern such as "MM/dd/yy".
        /// </summary>
        public string FormatDate(DateTime date)
        {
            string format = calendarFormat.Replace("a", "tt").Replace("E", "dddd");
            return InternalUtils.ParseFromDate(date, format, CultureInfo.InvariantCulture);
        }

        public Times_Fields GetDelta() { return delta; }
        public void SetDelta(Times_Fields value) { delta = value; }

        public Color GetBackgroundColor() { return backgroundColor; }
        public void SetBackgroundColor(ref Color value) { backgroundColor = value; }

        public Color GetColor() { return color; }
        public void SetColor(ref Color value) { color = value; }

        public Color GetGridColor() { return gridColor; }
        public void SetGridColor(ref Color value) { gridColor = value; }

        public Color GetWeekendColor() { return weekendColor; }
        public void SetWeekendColor(ref Color value) { weekendColor = value; }

        public Color GetDependencyColor() { return dependencyColor; }
        public void SetDependencyColor(ref Color value) { dependencyColor = value; }

        public Color GetBarColor() { return barColor; }
        public void SetBarColor(ref Color value) { barColor = value; }

        public Color GetProgressColor() { return progressColor; }
        public void SetProgressColor(Color value) { progressColor = value; }

        public Color GetCalendarColor() { return calendarColor; }
        public void SetCalendarColor(ref Color value) { calendarColor = value; }

        public Font GetFont() { return font; }
        public void SetFont(Font value) { font = value; }

        public Font GetCalendarFont() { return calendarFont; }
        public void SetCalendarFont(Font value) { calendarFont = value; }

        public void SetCalendarFormat(string value) { calendarFormat = value; }

        public string[] GetColumnTitles() { return columnTitles; }
        public void SetColumnTitles(string value) { columnTitles = value.Split(','); }

        /// <summary>
        /// A task or dependency was added or changed: the chart works out its size and draws again.
        /// </summary>
        internal void Changed()
        {
            if (Chart != null)
            {
                Chart.OnChartSizeChanged();
                Chart.Invalidate(true);
            }
        }
    }
}
