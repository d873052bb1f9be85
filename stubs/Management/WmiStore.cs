// Stand-in for the WMI repository behind System.Management. Each WMI class is one file
// "<Class>.txt" in $STANDIN_WMI (default: a folder under the system temp folder); an instance is
// a block of "Property=Value" lines, blocks apart by a blank line. A missing folder is an
// unreachable computer. Queries: SELECT *|props FROM Class [WHERE Prop = 'v' [AND ...]].
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace System.Management
{
    internal static class WmiStore
    {
        // The folder a new connection goes to.
        internal static string Folder
        {
            get
            {
                string folder = Environment.GetEnvironmentVariable("STANDIN_WMI");
                return string.IsNullOrEmpty(folder) ? Path.Combine(Path.GetTempPath(), "standin-wmi") : folder;
            }
        }

        // What WMI throws when the computer cannot be reached.
        internal static void CheckReachable(string folder)
        {
            if (!Directory.Exists(folder))
                throw new COMException("The RPC server is unavailable. (Exception from HRESULT: 0x800706BA)", unchecked((int)0x800706BA));
        }

        // The class's file, class names matched ignoring case as WMI does; null when it has none.
        internal static string FileOf(string folder, string className)
        {
            CheckReachable(folder);
            foreach (string file in Directory.GetFiles(folder, "*.txt"))
                if (string.Equals(Path.GetFileNameWithoutExtension(file), className, StringComparison.OrdinalIgnoreCase)) return file;
            return null;
        }

        // Every instance of the class, in file order; property names keep the file's spelling.
        internal static List<Dictionary<string, string>> Instances(string folder, string className)
        {
            var list = new List<Dictionary<string, string>>();
            string file = FileOf(folder, className);
            if (file == null) return list;
            Dictionary<string, string> block = null;
            foreach (string line in File.ReadAllLines(file))
            {
                if (line.Trim().Length == 0) { block = null; continue; }
                int eq = line.IndexOf('=');
                if (eq <= 0) continue;
                if (block == null) { block = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase); list.Add(block); }
                block[line.Substring(0, eq).Trim()] = line.Substring(eq + 1);
            }
            return list;
        }

        static readonly Regex Select = new Regex(@"^\s*SELECT\s+(?<props>.+?)\s+FROM\s+(?<class>\w+)(\s+WHERE\s+(?<where>.+?))?\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        static readonly Regex Condition = new Regex(@"^\s*(?<prop>\w+)\s*=\s*('(?<text>(\\.|[^'\\])*)'|""(?<text>(\\.|[^""\\])*)""|(?<text>[^\s']+))\s*$", RegexOptions.Singleline);

        // Runs a data query; a query outside the grammar is refused as WMI refuses it.
        internal static List<ManagementObject> Run(string folder, string query)
        {
            Match m = Select.Match(query ?? "");
            if (!m.Success) throw new ManagementException("Invalid query");
            var conditions = new List<KeyValuePair<string, string>>();
            if (m.Groups["where"].Success)
            {
                foreach (string part in Regex.Split(m.Groups["where"].Value, @"\s+AND\s+", RegexOptions.IgnoreCase))
                {
                    Match c = Condition.Match(part);
                    if (!c.Success) throw new ManagementException("Invalid query");
                    // WQL strings escape a backslash or a quote with a backslash.
                    conditions.Add(new KeyValuePair<string, string>(c.Groups["prop"].Value, Regex.Replace(c.Groups["text"].Value, @"\\(.)", "$1")));
                }
            }
            string props = m.Groups["props"].Value.Trim();
            string[] selected = props == "*" ? null : Regex.Split(props, @"\s*,\s*");
            var result = new List<ManagementObject>();
            foreach (var block in Instances(folder, m.Groups["class"].Value))
            {
                bool match = true;
                foreach (var c in conditions)
                {
                    string value;
                    if (!block.TryGetValue(c.Key, out value) || !string.Equals(value, c.Value, StringComparison.OrdinalIgnoreCase)) { match = false; break; }
                }
                if (!match) continue;
                var obj = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                if (selected == null) foreach (var p in block) obj[p.Key] = p.Value;
                else foreach (string p in selected) { string v; obj[p] = block.TryGetValue(p, out v) ? v : null; }
                result.Add(new ManagementObject(folder, m.Groups["class"].Value, obj));
            }
            return result;
        }
    }
}
