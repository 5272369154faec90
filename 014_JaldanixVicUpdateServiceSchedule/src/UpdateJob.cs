/*
 * Runs one scheduled update check. It reads the logger and configuration manager that the
 * scheduler stored in the job data. It skips the run when a vicupdater process is alive, or when
 * the version in the shared application-data text file is not newer than the installed version in
 * the registry. Otherwise it refreshes the updater settings, deletes the previous updater log and
 * launches vicupdater.exe from this assembly's folder with silent arguments. Version lookups and
 * log clearing catch and log their own errors, and anything else thrown is logged and returned as
 * a faulted task.
 */
using System;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using IniParser;
using IniParser.Model;
using Microsoft.Win32;
using Quartz;
using Jaldanix.Vic.UpdateService.Scheduler.Utilities;

namespace Jaldanix.Vic.UpdateService.Scheduler
{
    public class UpdateJob : IJob
    {
        private const string VIC_COMMON_APPDATA_PATH = "jaldanix.vic.commonappdata.path";
        private ILogger logger;
        private IUpdaterConfigurationManager configurationManager;

        public Task Execute(IJobExecutionContext context)
        {
            // Setup runs before the try block because the catch block logs through the logger that
            // Setup assigns.
            Setup(context);

            try
            {
                logger.LogEvent("Update check started.", EventLogEntryType.Information);

                // GetProcessesByName takes the name without ".exe", so this matches an updater
                // started by an earlier firing that is still running.
                if (Process.GetProcessesByName("vicupdater").Length > 0)
                {
                    logger.LogEvent("Update check aborted. An update it is already running.", EventLogEntryType.Warning);
                    return Task.CompletedTask;
                }

                if (!IsNewVersionAvailable())
                {
                    logger.LogEvent("Update check complete. No newer version found.", EventLogEntryType.Information);
                    return Task.CompletedTask;
                }

                // The shown UpdaterIniConfigurationManager catches and logs its own failures, so a
                // failed refresh still leads on to launching the updater.
                configurationManager.UpdateSettings();

                ClearLog();

                Console.WriteLine($"{GetType().FullName}: Execute Job Started");
                Process p = new Process();
                ProcessStartInfo pInfo = new ProcessStartInfo();
                pInfo.WindowStyle = ProcessWindowStyle.Hidden;

                // The updater is expected beside this assembly, not in the process's current
                // directory.
                string path = Path.Combine(Directory.GetParent(GetType().Assembly.Location).FullName, "vicupdater.exe");
                logger.LogEvent($"Executing file {path}", EventLogEntryType.Information);
                pInfo.FileName = path;

                pInfo.Arguments = "/silentall -nofreqcheck -nogui";
                pInfo.WorkingDirectory = Path.GetDirectoryName(path);
                p.StartInfo = pInfo;
                p.Start();
                // Dispose frees only the local handle, and the job does not wait for the updater
                // to exit, so the completion message below can be logged while it is still
                // running.
                p.Dispose();

                logger.LogEvent("Update check complete.", EventLogEntryType.Information);
                return Task.CompletedTask;
            }
            catch (Exception ex)
            {
                logger.LogEvent($"Encountered error: {ex.Message}", EventLogEntryType.Error);
                // The exception is returned as a faulted task rather than thrown, so it surfaces
                // to whoever awaits Execute.
                return Task.FromException(ex);
            }
        }

        private void Setup(IJobExecutionContext context)
        {
            logger = (ILogger)context.JobDetail.JobDataMap["logger"];

            configurationManager = (IUpdaterConfigurationManager)context.JobDetail.JobDataMap["configurationManager"];
        }

        private void ClearLog()
        {
            try
            {
                var updaterIni = configurationManager.GetData();
                // An empty DownloadsFolder means there is no log location, so nothing is deleted.
                if (updaterIni["General"]["DownloadsFolder"] != string.Empty)
                {
                    var defaultOutputLocation = updaterIni["General"]["DownloadsFolder"];
                    string path = Path.Combine(defaultOutputLocation, "updater.log");
                    if (File.Exists(path))
                    {
                        File.Delete(path);
                        logger.LogEvent("Cleared updater log file.", EventLogEntryType.Information);
                    }
                }
            }
            catch (Exception ex)
            {
                logger.LogEvent($"Error occurred while clearing the log - {ex.Message}", EventLogEntryType.Error);
            }
        }

        private bool IsNewVersionAvailable()
        {
            Version currentVersion = GetCurrentVersion();
            Version newVersion = GetNewVersion();

            // A missing or unparsable version on either side is treated as "no update", so the
            // updater is not launched.
            if (currentVersion == null || newVersion == null)
                return false;

            // Version compares each component as a number: current 1.9.0 against new 1.10.0
            // compares 9 with 10, giving a negative result, so an update runs.
            return currentVersion.CompareTo(newVersion) < 0;
        }

        private Version GetNewVersion()
        {
            try
            {
                string folderPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                    ConfigurationManager.AppSettings[VIC_COMMON_APPDATA_PATH]);
                string path = Path.Combine(folderPath, "vicversion.txt");
                if (File.Exists(path))
                {
                    string versionText = File.ReadAllText(path).Trim();
                    // The Version constructor throws on text such as "1" or "1.x", and the catch
                    // turns that into null.
                    return new Version(versionText);
                }
            }
            catch (Exception ex)
            {
                logger.LogEvent($"Error occurred while attempting to check new VIC version - {ex.Message}", EventLogEntryType.Warning);
            }

            return null;
        }

        private Version GetCurrentVersion()
        {
            try
            {
                using (var key = Registry.LocalMachine.OpenSubKey(@"Software\JALDANIX\JALDANIX VIC"))
                {
                    var versionString = key?.GetValue("Version", null);

                    // When the key or its Version value is absent, versionString is null and
                    // ToString throws, which the catch logs before returning null.
                    return new Version(versionString.ToString());
                }
            }
            catch (Exception ex)
            {
                logger.LogEvent($"Error occurred while attempting to check current VIC version - {ex.Message}", EventLogEntryType.Warning);
            }

            return null;
        }
    }
}
