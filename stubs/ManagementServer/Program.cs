// Stand-in for the management server that the agent (FendeZa2.exe) reports to: hosts AgentService
// where wcfClient.connectToServer connects, http://<host>:<port>/AgentService on BasicHttpBinding,
// and prints each call on standard output.
using System;
using System.Collections.Generic;
using System.IO;
using System.ServiceModel;
using System.Threading;
using System.Xml.Serialization;
using AlvaRa;
using FGGeneral;

namespace ManagementServer
{
    public static class Program
    {
        // ManagementServer.exe [--host NAME] [--port N] [MONITORS.xml [INTERFACES.xml]]
        // The host defaults to localhost and the port to 3898, where the agent connects; the agent's
        // ManagementServer setting names the same host.
        public static int Main(string[] args)
        {
            string host = "localhost", port = "3898";
            var files = new List<string>();
            for (int i = 0; i < args.Length; i++)
            {
                if (args[i] == "--host" && i + 1 < args.Length) host = args[++i];
                else if (args[i] == "--port" && i + 1 < args.Length) port = args[++i];
                else files.Add(args[i]);
            }
            SnmpMonitorList monitors = files.Count > 0 ? Read<SnmpMonitorList>(files[0]) : new SnmpMonitorList();
            List<SNMP_InterfaceTraffic> interfaces = files.Count > 1 ? Read<List<SNMP_InterfaceTraffic>>(files[1]) : new List<SNMP_InterfaceTraffic>();

            var stop = new ManualResetEvent(false);
            Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
            ServiceHost service = Open(new AgentService(monitors, interfaces, Console.Out), host, port);
            Console.WriteLine("Listening on " + service.Description.Endpoints[0].Address + " with " + monitors.Count + " monitors and " + interfaces.Count + " interfaces");
            stop.WaitOne();
            service.Close();
            return 0;
        }

        // Hosts the service at http://<host>:<port>/AgentService. It listens on that host's address
        // alone and answers requests made to that host name.
        public static ServiceHost Open(AgentService service, string host, string port)
        {
            var serviceHost = new ServiceHost(service);
            var binding = new BasicHttpBinding { HostNameComparisonMode = HostNameComparisonMode.Exact };
            serviceHost.AddServiceEndpoint(typeof(IAgentService), binding, "http://" + host + ":" + port + "/AgentService");
            serviceHost.Open();
            return serviceHost;
        }

        static T Read<T>(string file)
        {
            using (var stream = File.OpenRead(file))
                return (T)new XmlSerializer(typeof(T)).Deserialize(stream);
        }
    }
}
