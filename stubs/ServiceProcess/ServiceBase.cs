// Stand-in for System.ServiceProcess.ServiceBase: runs a service program under the stand-in
// service manager of ServiceController.cs.
using System;
using System.Threading;

namespace System.ServiceProcess
{
    public class ServiceBase : System.ComponentModel.Component
    {
        public string ServiceName { get; set; }

        protected virtual void OnStart(string[] args) { }
        protected virtual void OnStop() { }

        public static void Run(ServiceBase service)
        {
            Run(new[] { service });
        }

        // Runs the first service: OnStart, then Running until the controller asks it to stop,
        // then OnStop and Stopped; Stopped at once when OnStart throws. A service that is not
        // installed is refused.
        public static void Run(ServiceBase[] services)
        {
            ServiceBase service = services[0];
            string file = ServiceStore.Find(service.ServiceName);
            if (file == null)
            {
                Console.Error.WriteLine("Cannot start service " + service.ServiceName + ": it is not installed.");
                return;
            }
            try
            {
                service.OnStart(new string[0]);
            }
            catch (Exception ex)
            {
                // A service whose start fails falls back to Stopped, as Windows's service manager does.
                Console.Error.WriteLine("Service " + service.ServiceName + " failed to start: " + ex.Message);
                ServiceStore.SetStatus(file, ServiceControllerStatus.Stopped);
                return;
            }
            ServiceStore.SetStatus(file, ServiceControllerStatus.Running);
            while (ServiceStore.Read(file, "Status") != ((int)ServiceControllerStatus.StopPending).ToString()) Thread.Sleep(250);
            service.OnStop();
            ServiceStore.SetStatus(file, ServiceControllerStatus.Stopped);
        }
    }
}
