// Stand-in for the System.Management types that NSWMI.WMIClass uses (WMI). The data comes from
// the class files of WmiStore.cs; see there for the format.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;

namespace System.Management
{
    public class ManagementException : SystemException
    {
        public ManagementException(string message) : base(message) { }
    }

    public class ConnectionOptions
    {
        public string Username { get; set; }
        public string Password { get; set; }
        public bool EnablePrivileges { get; set; }
    }

    // "\\computer\root\cimv2": every computer answers from the data folder of the time the
    // scope is made.
    public class ManagementScope
    {
        internal readonly string Folder = WmiStore.Folder;

        /// <summary>
        /// The path and options are ignored, unlike System.Management, where they choose the
        /// computer and the credentials; here only the data folder counts.
        /// </summary>
        public ManagementScope(string path, ConnectionOptions options) { }

        public bool IsConnected { get; private set; }

        public void Connect()
        {
            WmiStore.CheckReachable(Folder);
            IsConnected = true;
        }
    }

    public abstract class ManagementQuery
    {
        public string QueryString { get; set; }
    }

    public class ObjectQuery : ManagementQuery
    {
        public ObjectQuery(string query) { QueryString = query; }
    }

    public class EventQuery : ManagementQuery
    {
        public EventQuery(string query) { QueryString = query; }
    }

    public class ManagementBaseObject
    {
        internal readonly Dictionary<string, object> Values;

        internal ManagementBaseObject(Dictionary<string, object> values) { Values = values; }

        // A property the block does not set, or sets empty, is null (not set), as WMI gives it.
        public object this[string propertyName]
        {
            get
            {
                object value;
                // A name the instance lacks gives null here, while System.Management throws a
                // ManagementException for a property the class does not define.
                Values.TryGetValue(propertyName, out value);
                return value as string == "" ? null : value;
            }
        }
    }

    public class ManagementObject : ManagementBaseObject
    {
        private readonly string folder;
        private readonly string className;

        internal ManagementObject(string folder, string className, Dictionary<string, string> values)
            : base(new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase))
        {
            this.folder = folder;
            this.className = className;
            foreach (var p in values) Values[p.Key] = p.Value;
        }

        // A method call on the instance is written as a line to Methods.log in the data folder;
        // it returns 0, WMI's success code.
        public object InvokeMethod(string methodName, object[] args)
        {
            WmiStore.CheckReachable(folder);
            File.AppendAllText(Path.Combine(folder, "Methods.log"),
                className + "." + methodName + "(" + string.Join(", ", args ?? new object[0]) + ")" + Environment.NewLine);
            // This stub returns 0 for any method name, while WMI runs the method, returns its
            // ReturnValue, and throws for a method the class does not have.
            return 0u;
        }
    }

    public class ManagementObjectCollection : IEnumerable
    {
        private readonly List<ManagementObject> items;

        internal ManagementObjectCollection(List<ManagementObject> items) { this.items = items; }

        public int Count { get { return items.Count; } }

        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public class ManagementObjectSearcher
    {
        private readonly ManagementScope scope;
        private readonly ObjectQuery query;

        public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query)
        {
            this.scope = scope;
            this.query = query;
        }

        public ManagementObjectCollection Get()
        {
            return new ManagementObjectCollection(WmiStore.Run(scope.Folder, query.QueryString));
        }
    }

    public class EventArrivedEventArgs : EventArgs
    {
        internal EventArrivedEventArgs(ManagementBaseObject newEvent) { NewEvent = newEvent; }
        public ManagementBaseObject NewEvent { get; private set; }
    }

    public delegate void EventArrivedEventHandler(object sender, EventArrivedEventArgs e);

    // SELECT * FROM __InstanceCreationEvent [WITHIN n] WHERE TargetInstance ISA 'Class': every n
    // seconds (default 1) raises EventArrived for each block added to the class's file since Start.
    public class ManagementEventWatcher
    {
        private static readonly Regex Creation = new Regex(@"FROM\s+__InstanceCreationEvent(\s+WITHIN\s+(?<within>[\d.]+))?\s+WHERE\s+TargetInstance\s+ISA\s+'(?<class>\w+)'", RegexOptions.IgnoreCase);
        private readonly string folder;
        private readonly string className;
        private readonly int interval = 1000;
        private Timer timer;
        private int seen;

        public event EventArrivedEventHandler EventArrived;

        public ManagementEventWatcher(ManagementScope scope, EventQuery query)
        {
            Match m = Creation.Match(query.QueryString ?? "");
            if (!m.Success) throw new ManagementException("Invalid query");
            folder = scope.Folder;
            className = m.Groups["class"].Value;
            if (m.Groups["within"].Success) interval = (int)(double.Parse(m.Groups["within"].Value, CultureInfo.InvariantCulture) * 1000);
        }

        public void Start()
        {
            seen = WmiStore.Instances(folder, className).Count;
            timer = new Timer(Poll, null, interval, interval);
        }

        public void Stop()
        {
            if (timer != null) timer.Dispose();
            timer = null;
        }

        private void Poll(object state)
        {
            lock (this)
            {
                List<Dictionary<string, string>> blocks;
                try { blocks = WmiStore.Instances(folder, className); }
                catch (Exception) { return; }
                for (int i = seen; i < blocks.Count; i++)
                {
                    var target = new ManagementObject(folder, className, blocks[i]);
                    var newEvent = new ManagementBaseObject(new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase) { { "TargetInstance", target } });
                    EventArrivedEventHandler handler = EventArrived;
                    if (handler != null) handler(this, new EventArrivedEventArgs(newEvent));
                }
                seen = blocks.Count;
            }
        }
    }

    public static class ManagementDateTimeConverter
    {
        // A CIM datetime "yyyyMMddHHmmss.ffffff+UUU" (UUU: minutes from UTC) as local time.
        public static DateTime ToDateTime(string dmtfDate)
        {
            DateTime time = DateTime.ParseExact(dmtfDate.Substring(0, 21), "yyyyMMddHHmmss.ffffff", CultureInfo.InvariantCulture);
            int offset = int.Parse(dmtfDate.Substring(21), CultureInfo.InvariantCulture);
            return DateTime.SpecifyKind(time.AddMinutes(-offset), DateTimeKind.Utc).ToLocalTime();
        }
    }
}
