using IniParser;
using IniParser.Model;
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;

namespace Jaldanix.Vic.UpdateService.Scheduler.Utilities
{
    /// <summary>
    /// Keeps the updater ini next to the service assembly and points its URL1 at an installer
    /// location discovered from the known hosts files.
    /// </summary>
    public class UpdaterIniConfigurationManager : IUpdaterConfigurationManager
    {
        private readonly ILogger logger;

        private const string VIC_COMMON_APPDATA_PATH = "jaldanix.vic.commonappdata.path";
        private const string VIC_KNOWN_HOSTS_PREFIX = "jaldanix.vic.updater.knownhosts.fileprefix";
        private const string VIC_UPDATER_CONFIG_DECLARATION = "jaldanix.rectrac.vicupdater.filedeclaration";
        private const string VIC_INSTALLER_URL_PATH = "jaldanix.rectrac.vicupdater.relativeurl";
        private const string VIC_UPDATER_CONFIG_FILENAME = "jaldanix.vic.updater.config";

        public UpdaterIniConfigurationManager(ILogger logger)
        {
            this.logger = logger;
        }

        public void UpdateSettings()
        {
            try
            {
                // Hosts are tried in file order and probing stops at the first host that yields a
                // verified configuration URL.
                Uri discoveredUrl = this.GetAnyKnownHostUris().Select(u => FindUpdaterConfigurationFile(u)).FirstOrDefault(u => u != null);
                if (discoveredUrl != null)
                {
                    UpdateInstallerUrl(discoveredUrl, GetUpdaterFilePath());
                }
            }
            catch (Exception ex)
            {
                logger.LogEvent($"Error encountered while attempting to set updater url - {ex.Message} - {ex.StackTrace}", EventLogEntryType.Error);
                return;
            }
        }

        /// <summary>
        /// Overrides the current updater ini field (URL1) for installer url.
        /// </summary>
        /// <param name="discoveredUrl">The url to the installer configuration file.</param>
        /// <param name="updaterConfigFilePath">The updater configuration file path.</param>
        public void UpdateInstallerUrl(Uri discoveredUrl, string updaterConfigFilePath)
        {
            if (discoveredUrl == null) throw new ArgumentNullException(nameof(discoveredUrl));

            IniData ini = GetData(updaterConfigFilePath);

            // Writes only when the value changes, so an unchanged URL leaves the ini file
            // untouched.
            if (ini["General"]["URL1"] != discoveredUrl.AbsoluteUri)
            {
                ini["General"]["URL1"] = discoveredUrl.AbsoluteUri;
                this.SetData(ini, updaterConfigFilePath);
                logger.LogEvent($"Modified Updater ini field URL1 ({discoveredUrl.AbsoluteUri})", EventLogEntryType.Information);
            }
        }

        public string GetUpdaterFilePath()
        {
            return Path.Combine(Directory.GetParent(GetType().Assembly.Location).FullName,
                                        ConfigurationManager.AppSettings[VIC_UPDATER_CONFIG_FILENAME]);
        }

        public IniData GetData()
        {
            return GetData(GetUpdaterFilePath());
        }

        private IniData GetData(string updaterConfigFilePath)
        {
            FileIniDataParser fileIniDataParser = new FileIniDataParser();
            return fileIniDataParser.ReadFile(updaterConfigFilePath, Encoding.UTF8);
        }

        public void SetData(IniData data)
        {
            SetData(data, GetUpdaterFilePath());
        }

        private void SetData(IniData data, string updaterConfigFilePath)
        {
            FileIniDataParser fileIniDataParser = new FileIniDataParser();
            // Written as UTF-8 without a byte order mark.
            fileIniDataParser.WriteFile(updaterConfigFilePath, data, new System.Text.UTF8Encoding(false));
        }

        /// <summary>
        /// Discovers the updater configuration file by checking the installer
        /// relative url under each path tier of the given url.
        /// </summary>
        /// <param name="uri">The url to crawl.</param>
        /// <returns>The url to the updater configuration file if verified or null if not found.</returns>
        private Uri FindUpdaterConfigurationFile(Uri uri)
        {
            // Tiers are probed in parallel; AsOrdered makes FirstOrDefault return the earliest tier
            // in the sequence that matches, not whichever responds first.
            return this.GetUriPathTiers(uri)
                .AsParallel()
                .AsOrdered()
                .FirstOrDefault(IsResponseInstallerConfiguration);
        }

        /// <summary>
        /// Returns true if the response starts with the configured file declaration.
        /// </summary>
        /// <param name="uri">The url to the installer's data file.</param>
        private bool IsResponseInstallerConfiguration(Uri uri)
        {
            try
            {
                HttpWebRequest httpWebRequest = (HttpWebRequest)WebRequest.Create(uri);
                httpWebRequest.AutomaticDecompression = DecompressionMethods.GZip;

                using (HttpWebResponse httpWebResponse = (HttpWebResponse)httpWebRequest.GetResponse())
                using (Stream stream = httpWebResponse.GetResponseStream())
                using (StreamReader streamReader = new StreamReader(stream))
                {
                    string content = streamReader.ReadToEnd();

                    // Any network, HTTP or parsing failure counts as not a match.
                    return content.StartsWith(ConfigurationManager.AppSettings[VIC_UPDATER_CONFIG_DECLARATION]);
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Generates increasing amounts of groupings of url path levels.
        /// </summary>
        /// <param name="uri">The top-level Host url and path, which will be transformed into 
        /// the authority host url plus path tiers.</param>
        /// <returns>a list of uris from the host authority plus each path tier</returns>
        private IEnumerable<Uri> GetUriPathTiers(Uri uri)
        {
            Uri authority = new Uri(uri.GetLeftPart(UriPartial.Authority));

            // A root path splits into one empty segment, so the loop also yields "/x", the same
            // URL as the authority probe.
            string[] splitPaths = uri.AbsolutePath.Trim(new char[] { '/' })
                .Split(new char[] { '/' });
            string vicInstallerUrlPath = ConfigurationManager.AppSettings[VIC_INSTALLER_URL_PATH];

            yield return new Uri(authority, vicInstallerUrlPath);

            for (int i = 1; i <= splitPaths.Length; i++)
            {
                string partialPath = string.Format("{0}/{1}",
                    string.Join("/", splitPaths.Take(i)),
                    vicInstallerUrlPath);
                yield return new Uri(authority, partialPath);
            }
        }

        /// <summary>
        /// Reads each known hosts file under the common appdata directory
        /// whose name starts with the configured prefix.
        /// The contents of these files is a fully qualified url plus path to service.
        /// </summary>
        /// <returns>List of all the known host service urls from the files</returns>
        private IEnumerable<Uri> GetAnyKnownHostUris()
        {
            // An unreadable file or malformed URL aborts the whole scan, and only URLs read before
            // the failure are returned.
            List<Uri> results = new List<Uri>();

            try
            {
                string folderPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                    ConfigurationManager.AppSettings[VIC_COMMON_APPDATA_PATH]);
                string[] knownHostsFiles = Directory.GetFiles(
                    folderPath,
                    $"{ConfigurationManager.AppSettings[VIC_KNOWN_HOSTS_PREFIX]}*",
                    SearchOption.TopDirectoryOnly);

                if (knownHostsFiles.Count() > 0)
                {
                    Array.ForEach(knownHostsFiles, x =>
                    {
                        var hostUrl = System.IO.File.ReadAllText(x).Trim();
                        results.Add(new Uri(hostUrl));
                    });
                }
                else
                {
                    logger.LogEvent($"No {ConfigurationManager.AppSettings[VIC_KNOWN_HOSTS_PREFIX]}* " +
                        $"files found at {folderPath}.", EventLogEntryType.Warning);
                }
            }
            catch (Exception ex)
            {
                logger.LogEvent($"Error occurred while attempting to set updater url from appdata - {ex.Message}", EventLogEntryType.Error);
            }

            return results;
        }
    }
}
