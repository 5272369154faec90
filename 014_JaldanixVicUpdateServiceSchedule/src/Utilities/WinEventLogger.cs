/*
 * Writes messages to the Windows event log under a fixed source, which is registered when the
 * logger is created.
 */
using System;
using System.Diagnostics;

namespace Jaldanix.Vic.UpdateService.Scheduler.Utilities
{
    public class WinEventLogger : ILogger
    {
        public const string WIN_EVENT_SOURCE = "VSIVICUpdateService";

        public WinEventLogger()
        {
            try
            {
                if (!EventLog.SourceExists(WIN_EVENT_SOURCE))
                {
                    // Creating a source needs administrative rights, and any failure is swallowed
                    // so construction never throws.
                    EventLog.CreateEventSource(WIN_EVENT_SOURCE, WIN_EVENT_SOURCE);
                }
            }
            catch (Exception) { }
        }

        public void LogEvent(string message, EventLogEntryType eventLogEntryType)
        {
            try
            {
                using (EventLog eventLog = new EventLog(WIN_EVENT_SOURCE))
                {
                    eventLog.Source = WIN_EVENT_SOURCE;
                    // Errors are swallowed so logging never throws inside callers' catch blocks.
                    // Every entry uses event ID 101 and category 1.
                    eventLog.WriteEntry(message, eventLogEntryType, 101, 1);
                }
            }
            catch (Exception) { }
        }
    }
}
