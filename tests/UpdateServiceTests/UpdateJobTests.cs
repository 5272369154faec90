/*
 * Runs the update job end to end against a scratch tree under Root. Each test writes the ini file,
 * the installed and offered versions and a known-hosts URL, then starts the Quartz scheduler
 * service and blocks until the logger reports a finished check. A background thread answers a
 * loopback HttpListener from the per-test pages dictionary and records each requested path.
 * Results come from log messages, the rewritten ini, the deleted updater.log and the run record
 * under the device directory. One test instead launches the built service under mono-service and
 * stops it with a signal.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Jaldanix.Vic.UpdateService.Scheduler;
using Jaldanix.Vic.UpdateService.Scheduler.Utilities;
using Microsoft.Win32;
using Xunit;

namespace UpdateServiceTests
{
    // The job runs through QuartzSchedulerService (every 3 s, see App.config) against an HTTP
    // server on 127.0.0.1; the vicupdater.exe stand-in records its runs in VIC_DEVICE_DIR.
    public class UpdateJobTests : IDisposable
    {
        /// <summary>
        /// The constructor wipes only AppData, Downloads and Dev, so the registry and event-log
        /// directories under Root persist between tests and each version test rewrites the registry
        /// value itself.
        /// </summary>
        const string Root = "/tmp/UpdateServiceTests"; // App.config: commonappdata.path is Root/appdata
        static readonly string AppData = Path.Combine(Root, "appdata");
        static readonly string Downloads = Path.Combine(Root, "downloads");
        static readonly string Dev = Path.Combine(Root, "dev");
        /// <summary>
        /// WaitForRun treats each line of this file that contains the given arguments as one run.
        /// </summary>
        static readonly string Runs = Path.Combine(Dev, "vicupdater.runs");
        /// <summary>
        /// This is the directory of the assembly that holds UpdateJob, and updater.ini is written
        /// next to it.
        /// </summary>
        static readonly string Here = Path.GetDirectoryName(typeof(UpdateJob).Assembly.Location);
        static readonly string Ini = Path.Combine(Here, "updater.ini");
        /// <summary>
        /// Tests assert that this line survives when the ini is not rewritten.
        /// </summary>
        const string OldUrl = "URL1 = http://localhost/old.txt";

        readonly HttpListener server = new HttpListener();
        /// <summary>
        /// Maps an absolute request path to a response body. Tests fill it before RunJob, and Serve
        /// reads it on its own thread.
        /// </summary>
        readonly Dictionary<string, string> pages = new Dictionary<string, string>();
        /// <summary>
        /// This is concurrent because Serve enqueues on the listener thread while a test may read
        /// it.
        /// </summary>
        readonly ConcurrentQueue<string> requested = new ConcurrentQueue<string>();
        readonly string host;

        static UpdateJobTests()
        {
            // Read by Mono on first use: Registry.LocalMachine lives under MONO_REGISTRY_PATH.
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" + Path.Combine(Root, "eventlog"));
            // The static constructor runs before any test, so processes started by the tests
            // inherit these variables.
            Environment.SetEnvironmentVariable("VIC_DEVICE_DIR", Dev);
        }

        public UpdateJobTests()
        {
            foreach (var dir in new[] { AppData, Downloads, Dev })
            {
                if (Directory.Exists(dir)) Directory.Delete(dir, true);
                Directory.CreateDirectory(dir);
            }
            // Seeded so the newer-version test can assert that the job deletes it.
            File.WriteAllText(Path.Combine(Downloads, "updater.log"), "last run");
            // Rewritten for every test, so a URL1 changed by an earlier run does not carry over.
            File.WriteAllText(Ini, $"[General]\n{OldUrl}\nDownloadsFolder = {Downloads}\n");

            // Port 0 makes the OS pick a free port. It is read from LocalEndpoint and released so
            // HttpListener can bind the same number.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            host = "http://127.0.0.1:" + ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            server.Prefixes.Add(host + "/");
            server.Start();
            // A background thread lets the blocking GetContext loop end with the process.
            new Thread(Serve) { IsBackground = true }.Start();
        }

        /// <summary>
        /// Closing makes GetContext throw, which ends Serve through its catch.
        /// </summary>
        public void Dispose() => server.Close();

        void Serve()
        {
            try
            {
                while (true)
                {
                    var ctx = server.GetContext();
                    string path = ctx.Request.Url.AbsolutePath, page;
                    requested.Enqueue(path);
                    // Any other path gets a web page (a 404 would hold one of the two connections
                    // that HttpWebRequest keeps per host, as the job does not close its response).
                    var bytes = Encoding.UTF8.GetBytes(pages.TryGetValue(path, out page) ? page : "<html>a web page</html>");
                    ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                    ctx.Response.Close();
                }
            }
            catch (Exception) { } // the listener was closed
        }

        /// <summary>
        /// The installed version goes to the registry and the offered version to vicversion.txt.
        /// The pair 1.2.9 and 1.2.10 counts as newer only under a numeric comparison, because as
        /// strings "1.2.10" sorts before "1.2.9".
        /// </summary>
        static void Versions(string installed, string offered)
        {
            using (var key = Registry.LocalMachine.CreateSubKey(@"Software\JALDANIX\JALDANIX VIC"))
                key.SetValue("Version", installed);
            File.WriteAllText(Path.Combine(AppData, "vicversion.txt"), offered);
        }

        /// <summary>
        /// With host/vic/app/ here, the first test expects the job to find the declaration at
        /// host/vic/vicupdates.txt, one path level up.
        /// </summary>
        static void KnownHost(string url) => File.WriteAllText(Path.Combine(AppData, "knownhosts-local.txt"), url);

        /// <summary>
        /// A fresh service is built per call. The call waits for the first finished check, stops
        /// the service, waits up to 20 s for Running to reach zero and returns a copy of the
        /// messages.
        /// </summary>
        static List<string> RunJob()
        {
            var log = new RecordingLogger();
            var service = new QuartzSchedulerService(log, new UpdaterIniConfigurationManager(log));
            service.Start().GetAwaiter().GetResult();
            try { Assert.True(log.Ended.Wait(TimeSpan.FromSeconds(20)), "the job did not run"); }
            finally { service.Stop().GetAwaiter().GetResult(); }
            // Stop does not wait for a run that the trigger began meanwhile: let it end first.
            for (int i = 0; i < 200 && log.Running > 0; i++)
                Thread.Sleep(100);
            // The copy is taken under the logger's lock because a late LogEvent could still be
            // appending.
            lock (log.Messages) return new List<string>(log.Messages);
        }

        // The stand-in's record once it holds `count` runs with these arguments.
        static string WaitForRun(string args, int count = 1)
        {
            // A missing record file reads as empty, so no line matches and the count is zero.
            Func<string> runs = () => File.Exists(Runs) ? File.ReadAllText(Runs) : "";
            // This polls for up to 10 s. With count 0 it returns at once, so asserting "" means
            // the file was never created.
            for (int i = 0; i < 100 && runs().Split('\n').Count(l => l.Contains(args)) < count; i++)
                Thread.Sleep(100);
            return runs();
        }

        [Fact]
        public void NewerVersion_WritesUrlFoundOnPathTier_ClearsLog_StartsUpdater()
        {
            Versions("1.2.9", "1.2.10");
            KnownHost(host + "/vic/app/");
            pages["/vic/vicupdates.txt"] = "[VICUpdater]\nfiles";

            var log = RunJob();

            // URL1 now points at the declaration found on the path tier.
            Assert.Contains($"URL1 = {host}/vic/vicupdates.txt", File.ReadAllText(Ini));
            Assert.False(File.Exists(Path.Combine(Downloads, "updater.log")));
            // Runs are counted from the "Executing file" messages, because the trigger may have
            // started the job more than once before Stop.
            Assert.Contains("/silentall -nofreqcheck -nogui", WaitForRun("/silentall", log.Count(m => m.StartsWith("Executing file"))));
        }

        [Fact]
        public void EqualVersions_StartsNoUpdater()
        {
            Versions("1.2.10", "1.2.10");
            KnownHost(host + "/vic/");
            pages["/vic/vicupdates.txt"] = "[VICUpdater]";

            Assert.Contains("Update check complete. No newer version found.", RunJob());
            Assert.Equal("", WaitForRun("/", 0));
            Assert.Contains(OldUrl, File.ReadAllText(Ini));
        }

        [Fact]
        public void VersionWrittenByAnotherProcess_IsSeenByTheNextCheck()
        {
            Versions("1.2.9", "1.2.10");
            KnownHost(host + "/vic/");
            pages["/vic/vicupdates.txt"] = "[VICUpdater]";
            Assert.Contains(RunJob(), m => m.StartsWith("Executing file"));

            string script = Path.Combine(Dev, "version.cs");
            // The child csharp process inherits MONO_REGISTRY_PATH, so it writes the same registry
            // the job reads.
            File.WriteAllText(script, @"Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@""Software\JALDANIX\JALDANIX VIC"").SetValue(""Version"", ""1.2.10"");");
            Process.Start(new ProcessStartInfo("csharp", script) { UseShellExecute = false }).WaitForExit();

            var log = RunJob();
            Assert.Contains("Update check complete. No newer version found.", log);
            // This passes only if the second service reads the value the other process wrote.
            Assert.DoesNotContain(log, m => m.StartsWith("Executing file"));
        }

        [Fact]
        public void UpdaterAlreadyRunning_StartsNoOther()
        {
            Versions("1.2.9", "1.2.10");
            string fake = Path.Combine(Dev, "vicupdater");
            // The copy runs as a process named vicupdater for 30 s while the job checks.
            File.Copy("/bin/sleep", fake);
            using (var running = Process.Start(new ProcessStartInfo(fake, "30") { UseShellExecute = false }))
            {
                try { Assert.Contains("Update check aborted. An update it is already running.", RunJob()); }
                finally { running.Kill(); }
            }
            Assert.Equal("", WaitForRun("/", 0));
        }

        [Fact]
        public void HostWithoutDeclaration_IsSkipped()
        {
            Versions("1.2.9", "1.2.10");
            KnownHost(host + "/other/");

            var log = RunJob();

            // No page is registered for this path, so Serve returns the HTML page, and the request
            // is still recorded.
            Assert.Contains("/other/vicupdates.txt", requested);
            Assert.Contains(OldUrl, File.ReadAllText(Ini));
            // The updater is still started even though no host declared an update.
            Assert.Contains("/silentall -nofreqcheck -nogui", WaitForRun("/silentall", log.Count(m => m.StartsWith("Executing file"))));
        }

        [Fact]
        public void Service_StartsAndStops_UnderMonoService()
        {
            string lockFile = Path.Combine(Dev, "service.lock");
            string exe = Path.Combine(Here, "Jaldanix.Vic.UpdateService.exe");
            // The -l file receives the daemon's pid, and mono-service returns while the service
            // keeps running.
            Process.Start(new ProcessStartInfo("mono-service", $"-l:{lockFile} -d:{Here} {exe}") { UseShellExecute = false }).WaitForExit();

            // OnStart turns on the updater's logging before it starts the scheduler.
            Assert.Contains("/set loglevel Error|Debug|Trace", WaitForRun("/set loglevel"));
            string pid = File.ReadAllText(lockFile).Trim();
            // mono-service catches SIGTERM (bit 14 of SigCgt) only once OnStart has returned.
            Func<bool> started = () => (Convert.ToUInt64(File.ReadAllLines($"/proc/{pid}/status")
                .First(l => l.StartsWith("SigCgt:")).Substring(7).Trim(), 16) & (1UL << 14)) != 0;
            try
            {
                for (int i = 0; i < 150 && !started(); i++)
                    Thread.Sleep(100);
            }
            finally { Process.Start("kill", pid).WaitForExit(); }
            // This waits up to 15 s for the process's /proc entry to disappear.
            for (int i = 0; i < 150 && Directory.Exists("/proc/" + pid); i++)
                Thread.Sleep(100);
            Assert.False(Directory.Exists("/proc/" + pid), "the service did not stop");
            Assert.False(File.Exists(lockFile), "the lock file stayed");
        }

        /// <summary>
        /// Running rises on each start message and falls on each completion, abort or error
        /// message. Ended is set by the first of those end messages and stays set.
        /// </summary>
        class RecordingLogger : ILogger
        {
            public readonly List<string> Messages = new List<string>();
            public readonly ManualResetEventSlim Ended = new ManualResetEventSlim();
            public int Running;

            public void LogEvent(string message, EventLogEntryType eventLogEntryType)
            {
                lock (Messages) Messages.Add(message);
                if (message.StartsWith("Update check started"))
                    Interlocked.Increment(ref Running);
                if (message.StartsWith("Update check complete") || message.StartsWith("Update check aborted") || message.StartsWith("Encountered error"))
                {
                    Interlocked.Decrement(ref Running);
                    Ended.Set();
                }
            }
        }
    }
}
