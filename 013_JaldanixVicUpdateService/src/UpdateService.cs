/*
 * Runs as a Windows service that first launches vicupdater.exe from the service assembly's folder
 * to raise its log level, then builds and starts a Quartz-based scheduler configured through an
 * updater INI configuration manager. Stop, pause and continue requests go to that scheduler. Start
 * and stop block until the scheduler's task completes. The scheduler field is set only in OnStart,
 * so the other handlers rely on OnStart having run first.
 */
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.ServiceProcess;
using Jaldanix.Vic.UpdateService.Scheduler;
using Jaldanix.Vic.UpdateService.Scheduler.Utilities;

namespace Jaldanix.Vic.UpdateService
{
    internal class UpdateService : ServiceBase
    {
        /// <summary>
        /// Assigned in OnStart rather than the constructor, so it is null until the service starts.
        /// </summary>
        private ISchedulerService scheduler;
        private ILogger logger;
        private IContainer components;

        public UpdateService()
        {
            InitializeComponent();

            this.logger = new WinEventLogger();
            this.AutoLog = true;
            this.EventLog.Source = "VSIVICUpdateService";
            this.EventLog.Log = "VSIVICUpdateService";
        }

        protected override void OnStart(string[] args)
        {
            this.TurnOnUpdaterLogging();
            this.scheduler = new QuartzSchedulerService(this.logger, new UpdaterIniConfigurationManager(this.logger));

            // Blocking keeps OnStart from returning before the scheduler runs; GetResult rethrows
            // the original exception rather than an AggregateException.
            this.scheduler.Start().GetAwaiter().GetResult();

            base.OnStart(args);
        }

        protected override void OnStop()
        {
            this.scheduler.Stop().GetAwaiter().GetResult();

            base.OnStop();
        }

        protected override void OnContinue()
        {
            this.scheduler.Continue();

            base.OnContinue();
        }

        protected override void OnPause()
        {
            this.scheduler.Pause();

            base.OnPause();
        }

        private void TurnOnUpdaterLogging()
        {
            var process = new Process();
            var startInfo = new ProcessStartInfo();
            startInfo.WindowStyle = ProcessWindowStyle.Hidden;
            var vicUpdaterPath = Path.Combine(Directory.GetParent(this.GetType().Assembly.Location).FullName, "vicupdater.exe");

            this.logger.LogEvent($"Turning on logging for {vicUpdaterPath}", EventLogEntryType.Information);
            startInfo.FileName = vicUpdaterPath;
            // Quoting keeps the pipe-separated level list a single argument.
            startInfo.Arguments = "/set loglevel \"Error|Debug|Trace\"";
            startInfo.WorkingDirectory = Path.GetDirectoryName(vicUpdaterPath);
            process.StartInfo = startInfo;
            process.Start();
            // Dispose releases only the process handle; the updater is neither waited on nor
            // stopped.
            process.Dispose();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new Container();
            this.ServiceName = "UpdateService";
        }
    }
}
