/*
 * Runs the update program's Module1.Main against a temporary agent folder and checks what it does.
 * The constructor gives each test a work folder, makes it the current directory and points
 * STANDIN_SERVICES at its services subfolder. It also serves the update subfolder over HTTP on a
 * free loopback port from a background thread. A test writes the configuration naming that URL,
 * publishes agent.dll with a filelist.xml carrying a checksum, installs and starts NSWinAgent,
 * then calls Main with the console captured. Dispose clears the failure switch, closes the
 * listener, stops the agent if it runs and deletes the folder.
 */
using System;
using System.Collections;
using System.Configuration.Install;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.ServiceProcess;
using System.Threading;
using Xunit;

namespace Up2date4.Tests
{
    // NSWinAgent for the tests: the service manager runs this program; it logs its starts and stops,
    // and fails to start while AGENT_START_FAILS is set.
    public class Agent : ServiceBase
    {
        protected override void OnStart(string[] args)
        {
            Console.WriteLine("OnStart");
            // The variable is read on every start, so setting it after the first start fails only
            // the later starts.
            if (Environment.GetEnvironmentVariable("AGENT_START_FAILS") != null) throw new InvalidOperationException("start failed");
        }
        protected override void OnStop() { Console.WriteLine("OnStop"); }
        public static void Main() { Run(new Agent { ServiceName = "NSWinAgent" }); }
    }

    // Up2date4's Main in an agent folder whose AgentUpdateURL is an update folder served on 127.0.0.1.
    public class Up2date4Tests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so every test gets its own random folder
        /// under temp, made by the constructor and removed by Dispose.
        /// </summary>
        readonly string work = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        readonly string update, url;
        readonly HttpListener listener = new HttpListener();

        public Up2date4Tests()
        {
            update = Directory.CreateDirectory(Path.Combine(work, "update")).FullName;
            Environment.SetEnvironmentVariable("STANDIN_SERVICES", Directory.CreateDirectory(Path.Combine(work, "services")).FullName);
            Environment.CurrentDirectory = work;
            // Port 0 lets the system pick a free port; its number is read and the probe released
            // so the HttpListener prefix can use it.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            url = "http://127.0.0.1:" + ((IPEndPoint)probe.LocalEndpoint).Port + "/";
            probe.Stop();
            listener.Prefixes.Add(url);
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext c;
                // GetContext throws once Dispose closes the listener, which ends this thread.
                try { c = listener.GetContext(); } catch { return; }
                // The request path maps to a file under update, so /filelist.xml reads
                // update\filelist.xml; a missing file answers 404.
                string file = Path.Combine(update, c.Request.Url.AbsolutePath.TrimStart('/'));
                if (File.Exists(file)) { byte[] b = File.ReadAllBytes(file); c.Response.OutputStream.Write(b, 0, b.Length); }
                else c.Response.StatusCode = 404;
                c.Response.Close();
            }
        }

        public void Dispose()
        {
            Environment.SetEnvironmentVariable("AGENT_START_FAILS", null);
            listener.Close();
            using (var agent = new ServiceController("NSWinAgent"))
                try { agent.Stop(); agent.WaitForStatus(ServiceControllerStatus.Stopped); } catch (InvalidOperationException) { }
            // The current directory is moved off work first, since Windows will not delete a
            // folder that is a process's current directory.
            Environment.CurrentDirectory = Path.GetTempPath();
            Directory.Delete(work, true);
        }

        /// <summary>
        /// Written relative to the current directory, which the constructor set to work.
        /// </summary>
        void Configure() { File.WriteAllText("agentconfiguration.xml", "<agenconfigurationClass><AgentUpdateURL>" + url + "</AgentUpdateURL></agenconfigurationClass>"); }

        // Publishes a file and a filelist.xml naming it; md5 overrides its checksum.
        void Publish(string md5 = null)
        {
            File.WriteAllText(Path.Combine(update, "agent.dll"), "new agent");
            // Each byte is formatted with "X" and no width, so bytes 0x0A, 0xFF give "AFF" rather
            // than "0AFF".
            if (md5 == null) foreach (byte b in MD5.Create().ComputeHash(File.ReadAllBytes(Path.Combine(update, "agent.dll")))) md5 += b.ToString("X");
            File.WriteAllText(Path.Combine(update, "filelist.xml"), "<ArrayOfFileListClass><FileListClass><FileName>agent.dll</FileName>" +
                "<RealFilename>agent.dll</RealFilename><FileMD5>" + md5 + "</FileMD5></FileListClass></ArrayOfFileListClass>");
        }

        void InstallAndStartAgent()
        {
            var installer = new ServiceInstaller { ServiceName = "NSWinAgent", Context = new InstallContext() };
            // assemblypath makes the service run this test assembly, whose Main runs Agent.
            installer.Context.Parameters["assemblypath"] = new Uri(typeof(Agent).Assembly.CodeBase).LocalPath;
            installer.Install(new Hashtable());
            using (var agent = new ServiceController("NSWinAgent")) { agent.Start(); agent.WaitForStatus(ServiceControllerStatus.Running); }
        }

        static string RunMain()
        {
            var output = new StringWriter();
            TextWriter console = Console.Out;
            Console.SetOut(output);
            // The console is restored in finally so a throwing Main does not leave later output
            // captured.
            try { Module1.Main(); } finally { Console.SetOut(console); }
            return output.ToString();
        }

        /// <summary>
        /// Each \n becomes a space, so the log compares against the one-line strings in the
        /// asserts.
        /// </summary>
        string AgentLog { get { return File.ReadAllText(Path.Combine(work, "services", "NSWinAgent.log")).Replace("\n", " "); } }

        [Fact]
        public void Main_StopsTheServiceDownloadsCheckedFilesAndStartsItAgain()
        {
            Configure();
            Publish();
            InstallAndStartAgent();
            string output = RunMain();
            Assert.Contains("Updated 1 files Successfully", output);
            Assert.Equal("new agent", File.ReadAllText(Path.Combine(work, "agent.dll")));
            // One start from InstallAndStartAgent, then one stop and one start during Main.
            Assert.Equal("OnStart OnStop OnStart ", AgentLog);
            Assert.Equal(ServiceControllerStatus.Running, new ServiceController("NSWinAgent").Status);
        }

        [Fact]
        public void Main_ReportsAFileWithAWrongChecksumAndStillStartsTheService()
        {
            Configure();
            Publish("0BAD");
            // An existing agent.dll shows that a bad checksum leaves the old file in place.
            File.WriteAllText(Path.Combine(work, "agent.dll"), "old agent");
            InstallAndStartAgent();
            string output = RunMain();
            Assert.Contains("Error in file checksum, MD5 is not true", output);
            Assert.Contains("Updating failed with errors", output);
            Assert.Equal("old agent", File.ReadAllText(Path.Combine(work, "agent.dll")));
            Assert.Equal("OnStart OnStop OnStart ", AgentLog);
        }

        [Fact]
        public void Main_EndsWhenTheServiceFailsToStartAgain()
        {
            Configure();
            Publish();
            InstallAndStartAgent();
            Environment.SetEnvironmentVariable("AGENT_START_FAILS", "1");
            string output = null;
            // Main runs on a background thread so a Main that never returns makes Join time out
            // after 60 seconds and fail the test instead of hanging it; output is read only after
            // Join.
            var main = new Thread(() => output = RunMain()) { IsBackground = true };
            main.Start();
            Assert.True(main.Join(60000));
            Assert.Contains("Failed to start service after update", output);
        }

        [Fact]
        public void Main_EndsWithoutConfigurationOrInstalledService()
        {
            // Main must stop first at the missing configuration, then, once it exists, at the
            // missing service, both times before agent.dll is downloaded.
            Publish();
            Assert.Contains("Error : Could not load Agent Configuration", RunMain());
            Configure();
            Assert.Contains("Windows Service is Not Installed", RunMain());
            Assert.False(File.Exists(Path.Combine(work, "agent.dll")));
        }
    }
}
