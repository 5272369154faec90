/*
 * Contract for starting, stopping, pausing and resuming a scheduled service.
 */
using System.Threading.Tasks;

namespace Jaldanix.Vic.UpdateService.Scheduler
{
    public interface ISchedulerService
    {
        Task Start();
        Task Stop();
        Task Continue();
        Task Pause();
    }
}
