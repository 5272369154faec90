/*
 * Reads, writes and refreshes the updater's ini settings as IniData.
 */
using IniParser.Model;

namespace Jaldanix.Vic.UpdateService.Scheduler.Utilities
{
    public interface IUpdaterConfigurationManager
    {
        void UpdateSettings();

        IniData GetData();

        void SetData(IniData data);
    }
}
