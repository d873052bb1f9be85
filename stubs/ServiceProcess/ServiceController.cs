// Stand-in for System.ServiceProcess.ServiceController, the Windows service manager's client.
// Each installed service is one file "<name>.service" in $STANDIN_SERVICES (default: a folder
// under the system temp folder) holding "Status=<number>" and "Path=<program>" lines.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;

namespace System.ServiceProcess
{
    public enum ServiceControllerStatus { Stopped = 1, StartPending = 2, StopPending = 3, Running = 4, ContinuePending = 5, PausePending = 6, Paused = 7 }
    public enum ServiceAccount { LocalService = 0, NetworkService = 1, LocalSystem = 2, User = 3 }
    public enum ServiceStartMode { Boot = 0, System = 1, Automatic = 2, Manual = 3, Disabled = 4 }

    // The file store shared by the controller, ServiceBase and the installers.
    internal static class ServiceStore
    {
        internal static string Folder
        {
            get
            {
                string folder = Environment.GetEnvironmentVariable("STANDIN_SERVICES");
                if (string.IsNullOrEmpty(folder)) folder = Path.Combine(Path.GetTempPath(), "standin-services");
                Directory.CreateDirectory(folder);
                return folder;
            }
        }

        // The file of an installed service, names matched ignoring case; null when not installed.
        internal static string Find(string name)
        {
            if (string.IsNullOrEmpty(name)) return null;
            foreach (string file in Directory.GetFiles(Folder, "*.service"))
                if (string.Equals(Path.GetFileNameWithoutExtension(file), name, StringComparison.OrdinalIgnoreCase)) return file;
            return null;
        }

        internal static string Read(string file, string key)
        {
            foreach (string line in File.ReadAllLines(file))
                if (line.StartsWith(key + "=")) return line.Substring(key.Length + 1);
            return null;
        }

        // Writes a new file and renames it over the old one, so that another process never reads it half written.
        internal static void Write(string file, ServiceControllerStatus status, string program)
        {
            string next = file + "." + Process.GetCurrentProcess().Id + ".new";
            File.WriteAllLines(next, new[] { "Status=" + (int)status, "Path=" + program });
            if (File.Exists(file)) File.Replace(next, file, null); else File.Move(next, file);
        }

        internal static void SetStatus(string file, ServiceControllerStatus status)
        {
            Write(file, status, Read(file, "Path"));
        }
    }

    public class ServiceController : IDisposable
    {
        private string name;

        public ServiceController() { }
        public ServiceController(string name) { this.name = name; }

        public static ServiceController[] GetServices()
        {
            var list = new List<ServiceController>();
            foreach (string file in Directory.GetFiles(ServiceStore.Folder, "*.service"))
                list.Add(new ServiceController(Path.GetFileNameWithoutExtension(file)));
            return list.ToArray();
        }

        private string ServiceFile
        {
            get
            {
                string file = ServiceStore.Find(name);
                if (file == null) throw new InvalidOperationException("Service " + name + " was not found on computer '.'.");
                return file;
            }
        }

        public string ServiceName
        {
            get { return Path.GetFileNameWithoutExtension(ServiceFile); }
            set { name = value; }
        }

        public ServiceControllerStatus Status
        {
            get { return (ServiceControllerStatus)int.Parse(ServiceStore.Read(ServiceFile, "Status")); }
        }

        public bool CanStop
        {
            get { return Status == ServiceControllerStatus.Running; }
        }

        // Marks the service StartPending and launches its program with mono; the program's
        // ServiceBase.Run marks it Running. Output goes to <name>.log beside the service file.
        public void Start()
        {
            string file = ServiceFile;
            if (Status != ServiceControllerStatus.Stopped) throw new InvalidOperationException("Cannot start service " + name + ": it is not stopped.");
            string program = ServiceStore.Read(file, "Path");
            ServiceStore.SetStatus(file, ServiceControllerStatus.StartPending);
            var info = new ProcessStartInfo("/bin/sh", "-c 'exec mono \"$0\" >> \"$1\" 2>&1 < /dev/null' \"" + program + "\" \"" + Path.ChangeExtension(file, ".log") + "\"");
            info.UseShellExecute = false;
            info.WorkingDirectory = Path.GetDirectoryName(program);
            Process.Start(info);
        }

        // Asks the running program to stop; its ServiceBase.Run marks it Stopped.
        public void Stop()
        {
            string file = ServiceFile;
            if (Status != ServiceControllerStatus.Running) throw new InvalidOperationException("Cannot stop service " + name + ": it is not running.");
            ServiceStore.SetStatus(file, ServiceControllerStatus.StopPending);
        }

        public void WaitForStatus(ServiceControllerStatus desiredStatus)
        {
            while (Status != desiredStatus) Thread.Sleep(250);
        }

        // As on Windows, throws when the status is not reached in time.
        public void WaitForStatus(ServiceControllerStatus desiredStatus, TimeSpan timeout)
        {
            DateTime until = DateTime.Now + timeout;
            while (Status != desiredStatus)
            {
                if (DateTime.Now > until) throw new TimeoutException("Time out has expired and the operation has not been completed.");
                Thread.Sleep(250);
            }
        }

        public void Dispose() { }
    }
}
