/*
 * Sink for messages tagged with a Windows event log entry type.
 */
using System.Diagnostics;

namespace Jaldanix.Vic.UpdateService.Scheduler.Utilities
{
    public interface ILogger
    {
        void LogEvent(string message, EventLogEntryType eventLogEntryType);
    }
}
