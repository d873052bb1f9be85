// Stand-in for the installers of System.ServiceProcess: ServiceInstaller registers a service
// with the stand-in service manager of ServiceController.cs, Stopped, with the program that
// installs it; Uninstall removes it.
using System.Collections;
using System.Configuration.Install;
using System.IO;
using System.Reflection;

namespace System.ServiceProcess
{
    public class ServiceProcessInstaller : ComponentInstaller
    {
        public ServiceAccount Account { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }

        public override void CopyFromComponent(System.ComponentModel.IComponent component) { }
    }

    public class ServiceInstaller : ComponentInstaller
    {
        public string ServiceName { get; set; }
        public string DisplayName { get; set; }
        public string Description { get; set; }
        public ServiceStartMode StartType { get; set; }

        public override void CopyFromComponent(System.ComponentModel.IComponent component) { }

        public override void Install(IDictionary stateSaver)
        {
            base.Install(stateSaver);
            string program = Context != null ? Context.Parameters["assemblypath"] : null;
            if (string.IsNullOrEmpty(program)) program = Assembly.GetEntryAssembly().Location;
            // DisplayName, Description, StartType and the process installer's account go
            // unrecorded here, unlike .NET, which registers them all with the service manager.
            ServiceStore.Write(Path.Combine(ServiceStore.Folder, ServiceName + ".service"), ServiceControllerStatus.Stopped, program);
        }

        public override void Uninstall(IDictionary savedState)
        {
            base.Uninstall(savedState);
            string file = ServiceStore.Find(ServiceName);
            if (file != null) File.Delete(file);
        }
    }
}
