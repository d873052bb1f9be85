// Stand-in for the management server's side of the agent's service contract (IAgentService of
// FendeZa2.exe): gives out the monitors and interfaces it was given and its own clock, keeps the
// monitors the agent updates, and writes one line for every other call, the operation's name and
// its arguments.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.ServiceModel;
using AlvaRa;
using FGGeneral;

namespace ManagementServer
{
    /// <summary>
    /// One instance serves every call and calls may run at once, so the monitor list is read and
    /// replaced only under a lock on it, and each log line is written and flushed under a lock on
    /// the writer, which keeps lines from different calls whole. Null monitor or interface lists
    /// become empty ones. An update replaces the stored monitor that has the same MonitorID, and
    /// changes nothing when no stored monitor matches or the monitor sent is null. The interface
    /// list is handed out as the same object on every call.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class AgentService : IAgentService
    {
        readonly SnmpMonitorList monitors;
        readonly List<SNMP_InterfaceTraffic> interfaces;
        readonly TextWriter output;

        public AgentService(SnmpMonitorList monitors, List<SNMP_InterfaceTraffic> interfaces, TextWriter output)
        {
            this.monitors = monitors ?? new SnmpMonitorList();
            this.interfaces = interfaces ?? new List<SNMP_InterfaceTraffic>();
            this.output = output;
        }

        // A monitor prints as "MonitorID, Status, StatusText, LastValue, LastTextValue".
        static string Text(object value)
        {
            if (value == null) return "";
            var monitor = value as SNMPMonitorConfiguration;
            if (monitor != null)
                return string.Join(", ", Text(monitor.MonitorID), Text(monitor.Status), Text(monitor.StatusText), Text(monitor.LastValue), Text(monitor.LastTextValue));
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        void Write(string operation, params object[] args)
        {
            lock (output)
            {
                output.WriteLine(operation + " " + string.Join(", ", args.Select(Text)));
                output.Flush();
            }
        }

        public DateTime AgentGetServerTime() { return DateTime.Now; }

        // A copy, as a reply over the wire is: the agent's pass goes through it while its updates come in.
        public SnmpMonitorList Agent_getAllLoadedMonitors(string DeviceID, string AgentIP)
        {
            var list = new SnmpMonitorList();
            lock (monitors) list.AddRange(monitors);
            return list;
        }

        public List<SNMP_InterfaceTraffic> Agent_getAllLoadedInterfaces(string DeviceID, string AgentIP) { return interfaces; }

        public void AgentImAlive(string DeviceID, string AgentIP) { Write("AgentImAlive", DeviceID, AgentIP); }
        public void AgentSendResponseTime(string DeviceID, string AgentIP, int ResponseTime) { Write("AgentSendResponseTime", DeviceID, AgentIP, ResponseTime); }
        public void AgentPerfCPU(string DeviceID, string AgentIP, long StatTime, int CPU) { Write("AgentPerfCPU", DeviceID, AgentIP, StatTime, CPU); }
        public void AgentPerfMemory(string DeviceID, string AgentIP, long StatTime, long Used, long Free) { Write("AgentPerfMemory", DeviceID, AgentIP, StatTime, Used, Free); }

        // Keeps the monitor it is sent in place of the one with its MonitorID, so the next pass gets
        // it back with its state, as a management server keeps it.
        public void Agent_UpdateMonitorStatus(string DeviceID, string AgentIP, SNMPMonitorConfiguration Monitor)
        {
            Write("Agent_UpdateMonitorStatus", DeviceID, AgentIP, Monitor);
            lock (monitors)
            {
                int index = monitors.FindIndex(m => Monitor != null && m.MonitorID == Monitor.MonitorID);
                if (index >= 0) monitors[index] = Monitor;
            }
        }

        public void Agent_AddMonitorData(string DeviceID, long Device, long UTCTime, int MonitorID, double Value, string Text, int Loss, int ResponseTime)
        { Write("Agent_AddMonitorData", DeviceID, Device, UTCTime, MonitorID, Value, Text, Loss, ResponseTime); }

        public void Agent_AddMonitorData2(long StatTime, string DeviceID, long IP, SNMPMonitorConfiguration Monitor, double Value, string Text, int Loss, int ResponseTime)
        { Write("Agent_AddMonitorData2", StatTime, DeviceID, IP, Monitor, Value, Text, Loss, ResponseTime); }

        public void Agent_WriteDataDeviceStorageUsageStatisticsToDB2(long StatTime, string DeviceID, long IP, SNMPMonitorConfiguration Monitor, long Total, long Used, long Free, long UsedPercent, long FreePercent, int Loss)
        { Write("Agent_WriteDataDeviceStorageUsageStatisticsToDB2", StatTime, DeviceID, IP, Monitor, Total, Used, Free, UsedPercent, FreePercent, Loss); }

        public void Agent_WriteDataDeviceCPUPercentStatisticsToDB2(long StatTime, string DeviceID, long IP, SNMPMonitorConfiguration Monitor, int CPUPercent)
        { Write("Agent_WriteDataDeviceCPUPercentStatisticsToDB2", StatTime, DeviceID, IP, Monitor, CPUPercent); }

        public void Agent_WriteDataDeviceMemUsageStatisticsToDB2(long StatTime, string DeviceID, long IP, SNMPMonitorConfiguration Monitor, long Used, long Free, int Loss)
        { Write("Agent_WriteDataDeviceMemUsageStatisticsToDB2", StatTime, DeviceID, IP, Monitor, Used, Free, Loss); }

        public void Agent_WriteDataDeviceVirtualMemUsageStatisticsToDB2(long StatTime, string DeviceID, long IP, SNMPMonitorConfiguration Monitor, long Used, long Free, int Loss)
        { Write("Agent_WriteDataDeviceVirtualMemUsageStatisticsToDB2", StatTime, DeviceID, IP, Monitor, Used, Free, Loss); }

        // A service prints as "Name State".
        public void Agent_SendWindowsServiceInfo(string DeviceID, string AgentIP, List<WindowsServiceInfo> Services)
        { Write("Agent_SendWindowsServiceInfo", DeviceID, AgentIP, string.Join("; ", (Services ?? new List<WindowsServiceInfo>()).Select(s => s.Name + " " + s.State))); }

        public void Agent_SendSystemUptime(string DeviceID, string AgentIP, long Uptime) { Write("Agent_SendSystemUptime", DeviceID, AgentIP, Uptime); }

        public void AgentSendEventDbQueueOneWay(string DeviceID, string AgentIP, DbQueueData EventLog)
        {
            if (EventLog == null) { Write("AgentSendEventDbQueueOneWay", DeviceID, AgentIP); return; }
            Write("AgentSendEventDbQueueOneWay", DeviceID, AgentIP, EventLog.LogFile, EventLog.RecordNumber, EventLog.EventCode, EventLog.EventType, EventLog.SourceName, EventLog.Message, EventLog.ComputerName, EventLog.TimeGenerated);
        }

        // The process figures follow the monitor: CPUPercent, MemUsage, Loss.
        public void Agent_AddMonitorProcessData(string DeviceID, string AgentIP, SNMPMonitorConfiguration Monitor)
        {
            WMI_ProcessData data = Monitor == null ? null : Monitor.ProcessMonitorData;
            if (data == null) Write("Agent_AddMonitorProcessData", DeviceID, AgentIP, Monitor);
            else Write("Agent_AddMonitorProcessData", DeviceID, AgentIP, Monitor, data.CPUPercent, data.MemUsage, data.Loss);
        }

        public void Agent_SendInterfaceCounters(string DeviceID, DateTime MonitorTime, string ipaddress, int Ifinterface, double Timestamp_Sys100NS, double Timestamp_PerfTime,
            double Frequency_PerfTime, double Frequency_Sys100NS, double IfInOctets, double NodeIfOutOctets, double NodeIfInUcastPkts, double NodeIfInNUcastPkts,
            double NodeIfInDiscards, double NodeIfInErrors, double NodeIfInUnknownProtos, double NodeIfOutUcastPkts, double NodeIfOutNUcastPkts, double NodeIfOutDiscards, double NodeIfOutErrors, double NodeIfOutQlen,
            bool Failed, int NodeAdminStatus, int NodeOperStatus, int NodeLastChange, string StatusText, double Speed, int InterfaceType)
        {
            Write("Agent_SendInterfaceCounters", DeviceID, MonitorTime.ToString("s"), ipaddress, Ifinterface, Timestamp_Sys100NS, Timestamp_PerfTime,
                Frequency_PerfTime, Frequency_Sys100NS, IfInOctets, NodeIfOutOctets, NodeIfInUcastPkts, NodeIfInNUcastPkts,
                NodeIfInDiscards, NodeIfInErrors, NodeIfInUnknownProtos, NodeIfOutUcastPkts, NodeIfOutNUcastPkts, NodeIfOutDiscards, NodeIfOutErrors, NodeIfOutQlen,
                Failed, NodeAdminStatus, NodeOperStatus, NodeLastChange, StatusText, Speed, InterfaceType);
        }
    }
}
