/*
 * Hosts the Quartz scheduler that runs UpdateJob on a cron timetable read from app settings. Start
 * builds the scheduler, puts the shared logger and configuration manager into the job's data map,
 * schedules the job and starts the scheduler. Pause, Continue and Stop act on that scheduler, so
 * they need Start to have run first, because the scheduler field is assigned only during Setup.
 */
using System;
using System.Configuration;
using System.Threading.Tasks;
using Quartz;
using Quartz.Impl;
using Jaldanix.Vic.UpdateService.Scheduler.Utilities;

namespace Jaldanix.Vic.UpdateService.Scheduler
{
    public class QuartzSchedulerService : ISchedulerService
    {
        private const string updateScheduleCron = "jaldanix.vic.updater.cronschedule";
        private readonly ILogger logger;
        private readonly IUpdaterConfigurationManager configurationManager;
        private IJobDetail job;
        private IScheduler scheduler;

        public QuartzSchedulerService(ILogger logger, IUpdaterConfigurationManager configurationManager)
        {
            this.logger = logger;
            this.configurationManager = configurationManager;
        }

        private async Task Setup()
        {
            scheduler = await (new StdSchedulerFactory()).GetScheduler();
            await scheduler.Start();

            job = JobBuilder.Create<UpdateJob>()
                .WithDescription("Invokes the update for JALDANIX VIC")
                .WithIdentity("job", "defaultgroup")
                .Build();

            // UpdateJob reads these two entries back by the same keys, so renaming a key on one
            // side breaks the job.
            job.JobDataMap["logger"] = logger;
            job.JobDataMap["configurationManager"] = configurationManager;

            // Quartz cron expressions begin with a seconds field, so "0 0 2 * * ?" fires daily at
            // 02:00.
            string cronSchedule = ConfigurationManager.AppSettings[updateScheduleCron];
            ITrigger trigger = TriggerBuilder.Create()
                .WithIdentity("trigger", "defaultgroup")
                .StartNow()
                .WithCronSchedule(cronSchedule)
                .Build();

            await scheduler.ScheduleJob(job, trigger);
        }

        public async Task Continue()
        {
            await scheduler.ResumeAll();
        }

        public async Task Pause()
        {
            await scheduler.PauseAll();
        }

        public async Task Start()
        {
            // Setup is run synchronously here, and its exceptions reach the caller of Start.
            Setup().GetAwaiter().GetResult();
            await scheduler.Start();
        }

        public async Task Stop()
        {
            await scheduler.Shutdown();
        }
    }
}
