/*
 * Checks how SpecialIE7Settings handles the per-user browser cache mode (SyncMode5) and the
 * AllowWindowReuse value. With LeaveAsIs, the registry value is kept and turned into the
 * process-wide HTTP cache policy. By default, the required mode is written for the session and
 * removed again on restore. Each test first sets the registry to a known state through Swap, keeps
 * the old values it returns, and hands them back to Swap in a finally block so the user's own
 * settings survive a failing assertion.
 */
using System.Net;
using System.Net.Cache;
using Microsoft.Win32;
using Xunit;

namespace Aras.Innovator.Tests
{
    // Runs against Mono's own registry store (the user's ~/.mono/registry); each test puts back
    // the values it touched.
    public class SpecialIE7SettingsTests
    {
        private const string InternetSettings = @"Software\Microsoft\Windows\CurrentVersion\Internet Settings";
        private const string IEMain = @"SOFTWARE\Microsoft\Internet Explorer\Main";

        /// <summary>
        /// Creates the key under HKEY_CURRENT_USER when needed, replaces one value and returns what
        /// was there before, or null when it was absent. Passing null deletes the value, and
        /// DeleteValue's false argument keeps that from throwing when nothing is there, so feeding
        /// a returned null back in leaves an absent value absent.
        /// </summary>
        private static object Swap(string path, string name, object value)
        {
            using (var key = Registry.CurrentUser.CreateSubKey(path))
            {
                object old = key.GetValue(name);
                if (value == null)
                    key.DeleteValue(name, false);
                else
                    key.SetValue(name, value, RegistryValueKind.DWord);
                return old;
            }
        }

        /// <summary>
        /// Opens the key without creating it, so it reports only what the settings class left
        /// behind; a missing value gives null.
        /// </summary>
        private static object Read(string path, string name)
        {
            using (var key = Registry.CurrentUser.OpenSubKey(path))
                return key.GetValue(name);
        }

        [Fact]
        public void LeaveAsIsTakesTheBrowsersSettingForTheClientsRequests()
        {
            object syncMode = Swap(InternetSettings, "SyncMode5", 0);   // the browser's "Never"
            object reuse = Swap(IEMain, "AllowWindowReuse", 0);
            // DefaultCachePolicy is static for the whole process, so it is saved here and put back
            // in finally; otherwise later requests in the same run would keep the policy this test
            // produced.
            RequestCachePolicy policy = HttpWebRequest.DefaultCachePolicy;
            try
            {
                var settings = new SpecialIE7Settings { RequiredSyncMode5 = SyncMode5.LeaveAsIs };
                settings.BackupCurrent();
                settings.ApplyRequired();
                settings.ApplyToCurrentProcess();

                Assert.Equal(HttpRequestCacheLevel.CacheIfAvailable, ((HttpRequestCachePolicy)HttpWebRequest.DefaultCachePolicy).Level);
                Assert.Equal(0, Read(InternetSettings, "SyncMode5"));
            }
            finally
            {
                HttpWebRequest.DefaultCachePolicy = policy;
                Swap(InternetSettings, "SyncMode5", syncMode);
                Swap(IEMain, "AllowWindowReuse", reuse);
            }
        }

        [Fact]
        public void RequiredModeIsWrittenForTheSessionAndAnAbsentValueIsRemovedAgain()
        {
            object syncMode = Swap(InternetSettings, "SyncMode5", null);
            object reuse = Swap(IEMain, "AllowWindowReuse", null);
            try
            {
                var settings = new SpecialIE7Settings();   // requires EveryVisit unless told otherwise
                settings.BackupCurrent();
                settings.ApplyRequired();

                Assert.Equal(3, Read(InternetSettings, "SyncMode5"));   // the browser's "Every visit"
                Assert.Equal(0, Read(IEMain, "AllowWindowReuse"));

                // The backup was taken while SyncMode5 was absent, so restoring deletes the value
                // instead of writing a number back.
                settings.RestoreOriginal();
                Assert.Null(Read(InternetSettings, "SyncMode5"));
            }
            finally
            {
                Swap(InternetSettings, "SyncMode5", syncMode);
                Swap(IEMain, "AllowWindowReuse", reuse);
            }
        }
    }
}
