using System;
using System.IO;
using System.Windows.Forms;
using Xunit;

namespace Aras.Diagnostics.Tests
{
    // One class: the handlers share one logs folder.
    public class UnhandledErrorHandlerTests
    {
        private static string InitNewLogsFolder(int days)
        {
            string folder = Path.Combine(Path.GetTempPath(), "DiagnosticsTests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            WebUnhandledErrorHandler.Init(folder, days);
            return folder;
        }

        private static string TodaysLog(string folder)
        {
            return File.ReadAllText(Assert.Single(Directory.GetFiles(folder, "*" + DateTime.Now.ToString("yyyy-MM-dd") + ".log")));
        }

        [Fact]
        public void HandleExceptionWritesTheExceptionToTheLogsFolder()
        {
            string folder = InitNewLogsFolder(7);
            try { throw new InvalidOperationException("outer", new ArgumentException("inner cause")); }
            catch (Exception e) { UnhandledErrorHandler.HandleException(e); }

            string log = TodaysLog(folder);
            Assert.Contains("System.InvalidOperationException: outer", log);
            Assert.Contains("inner cause", log);
            Assert.Contains(nameof(HandleExceptionWritesTheExceptionToTheLogsFolder), log);
        }

        [Fact]
        public void AWindowsFormsThreadExceptionIsLoggedOnceTheHandlerIsAttached()
        {
            string folder = InitNewLogsFolder(7);
            UnhandledErrorHandler.AttachThreadExceptionHandler();
            UnhandledErrorHandler.AttachThreadExceptionHandler();
            Application.OnThreadException(new InvalidOperationException("from a control event"));

            string log = TodaysLog(folder);
            Assert.Contains("from a control event", log);
            Assert.Equal(log.IndexOf("from a control event"), log.LastIndexOf("from a control event"));
        }

        [Fact]
        public void InitDeletesTheLogsOlderThanTheDaysToKeep()
        {
            string folder = InitNewLogsFolder(7);
            string old = Path.Combine(folder, "UnhandledErrors_" + DateTime.Now.AddDays(-3).ToString("yyyy-MM-dd") + ".log");
            string kept = Path.Combine(folder, "UnhandledErrors_" + DateTime.Now.AddDays(-1).ToString("yyyy-MM-dd") + ".log");
            string other = Path.Combine(folder, "other.log");
            File.WriteAllText(old, "x");
            File.WriteAllText(kept, "x");
            File.WriteAllText(other, "x");

            WebUnhandledErrorHandler.Init(folder, 2);
            Assert.False(File.Exists(old));
            Assert.True(File.Exists(kept));
            Assert.True(File.Exists(other));
        }
    }
}
