// Stand-in for System.Management.Automation.Runspaces: runs PowerShell pipelines against the
// data of a Windows DHCP server (or any cmdlet) kept in $STANDIN_POWERSHELL (default: a folder
// under the system temp folder). Each cmdlet is one file "<Cmdlet>.txt": blocks of
// "Property=Value" lines, one block per output object, blocks apart by a blank line.
// "Cmdlet -Param 'v' | select A, B" gives the blocks whose Param is v with properties A and B;
// Add-PSSnapin does nothing; Out-String turns its input into text; any other command without a
// file is unknown, as in PowerShell. Remote runspaces answer from the same folder.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Text;

namespace System.Management.Automation.Runspaces
{
    public enum AuthenticationMechanism { Default = 0, Basic = 1, Negotiate = 2, NegotiateWithImplicitCredential = 3, Credssp = 4, Digest = 5, Kerberos = 6 }

    public class RunspaceConnectionInfo
    {
        public AuthenticationMechanism AuthenticationMechanism { get; set; }
    }

    public sealed class WSManConnectionInfo : RunspaceConnectionInfo
    {
        public WSManConnectionInfo(Uri uri, string shellUri, PSCredential credential)
        {
            ConnectionUri = uri; ShellUri = shellUri; Credential = credential;
        }
        public Uri ConnectionUri { get; private set; }
        public string ShellUri { get; private set; }
        public PSCredential Credential { get; private set; }
    }

    public static class RunspaceFactory
    {
        public static Runspace CreateRunspace() { return new Runspace(null); }
        public static Runspace CreateRunspace(RunspaceConnectionInfo connectionInfo) { return new Runspace(connectionInfo); }
    }

    public class Runspace : IDisposable
    {
        internal Runspace(RunspaceConnectionInfo connectionInfo) { ConnectionInfo = connectionInfo; }
        public RunspaceConnectionInfo ConnectionInfo { get; private set; }
        /// <summary>
        /// Open does nothing in this stub, unlike PowerShell, where it opens the runspace and, for
        /// WSManConnectionInfo, connects to the remote computer; the connection info and its
        /// credential are never used.
        /// </summary>
        public void Open() { }
        public Pipeline CreatePipeline() { return new Pipeline(); }
        public void Dispose() { }
    }

    public class CommandCollection
    {
        internal readonly List<string> Texts = new List<string>();
        /// <summary>
        /// In PowerShell, Add takes one command name; this stub parses it as script text, the same
        /// as AddScript.
        /// </summary>
        public void Add(string command) { Texts.Add(command); }
        public void AddScript(string scriptContents) { Texts.Add(scriptContents); }
    }

    public class Pipeline : IDisposable
    {
        internal Pipeline() { }
        public CommandCollection Commands { get; } = new CommandCollection();

        // The commands run in order, each taking the previous one's output, as the stages of one pipeline.
        public Collection<PSObject> Invoke()
        {
            var objects = new List<PSObject>();
            foreach (string text in Commands.Texts)
                foreach (List<string> stage in Parse(text))
                    objects = Run(stage, objects);
            return new Collection<PSObject>(objects);
        }

        public void Dispose() { }

        private static string Folder
        {
            get
            {
                string folder = Environment.GetEnvironmentVariable("STANDIN_POWERSHELL");
                return string.IsNullOrEmpty(folder) ? Path.Combine(Path.GetTempPath(), "standin-powershell") : folder;
            }
        }

        private const string SingleQuotes = "'\u2018\u2019\u201A\u201B";

        // Splits a script into pipeline stages of words. A quoted word keeps a leading "-" as text,
        // so it is marked with a leading NUL; inside single quotes a doubled quote is one quote.
        private static List<List<string>> Parse(string script)
        {
            var stages = new List<List<string>> { new List<string>() };
            int i = 0;
            while (i < script.Length)
            {
                char c = script[i];
                if (char.IsWhiteSpace(c) || c == ',') { i++; continue; }
                if (c == '|') { stages.Add(new List<string>()); i++; continue; }
                var word = new StringBuilder();
                if (SingleQuotes.IndexOf(c) >= 0 || c == '"')
                {
                    bool single = c != '"';
                    i++;
                    while (i < script.Length)
                    {
                        bool quote = single ? SingleQuotes.IndexOf(script[i]) >= 0 : script[i] == '"';
                        if (quote && i + 1 < script.Length && (single ? SingleQuotes.IndexOf(script[i + 1]) >= 0 : script[i + 1] == '"')) { word.Append(script[i]); i += 2; }
                        else if (quote) { i++; break; }
                        else word.Append(script[i++]);
                    }
                    stages[stages.Count - 1].Add("\0" + word);
                }
                else
                {
                    while (i < script.Length && !char.IsWhiteSpace(script[i]) && script[i] != '|' && script[i] != ',') word.Append(script[i++]);
                    stages[stages.Count - 1].Add(word.ToString());
                }
            }
            stages.RemoveAll(s => s.Count == 0);
            return stages;
        }

        private static string Text(string word) { return word.TrimStart('\0'); }

        private static List<PSObject> Run(List<string> stage, List<PSObject> input)
        {
            string name = Text(stage[0]);
            var output = new List<PSObject>();
            // Add-PSSnapin loads nothing and gives no output here; Windows PowerShell loads the
            // snap-in and reports an error when it is not registered.
            if (name.Equals("Add-PSSnapin", StringComparison.OrdinalIgnoreCase)) return output;
            if (name.Equals("select", StringComparison.OrdinalIgnoreCase) || name.Equals("Select-Object", StringComparison.OrdinalIgnoreCase))
            {
                foreach (PSObject obj in input)
                {
                    var selected = new PSObject();
                    for (int i = 1; i < stage.Count; i++)
                    {
                        if (stage[i].Equals("-Property", StringComparison.OrdinalIgnoreCase)) continue;
                        PSPropertyInfo p = obj.Properties[Text(stage[i])];
                        selected.Properties.Add(new PSPropertyInfo(p != null ? p.Name : Text(stage[i]), p != null ? p.Value : null));
                    }
                    output.Add(selected);
                }
                return output;
            }
            if (name.Equals("Out-String", StringComparison.OrdinalIgnoreCase))
            {
                var text = new StringBuilder();
                foreach (PSObject obj in input)
                {
                    int width = 0;
                    foreach (PSPropertyInfo p in obj.Properties) width = Math.Max(width, p.Name.Length);
                    if (width == 0) { text.AppendLine(obj.ToString()); continue; }
                    foreach (PSPropertyInfo p in obj.Properties) text.AppendLine(p.Name.PadRight(width) + " : " + p.Value);
                    text.AppendLine();
                }
                output.Add(new PSObject(text.ToString()));
                return output;
            }

            string file = null;
            if (Directory.Exists(Folder))
                foreach (string f in Directory.GetFiles(Folder, "*.txt"))
                    if (string.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase)) file = f;
            if (file == null) throw new CommandNotFoundException(name);

            // Parameters "-Name value" keep the objects whose property Name equals value.
            var filters = new List<KeyValuePair<string, string>>();
            // Here any "-Name value" pair filters on a property of that name; real cmdlets bind it
            // to their declared parameters and reject an unknown one.
            for (int i = 1; i < stage.Count; i++)
                if (stage[i].StartsWith("-") && i + 1 < stage.Count && !stage[i + 1].StartsWith("-"))
                    filters.Add(new KeyValuePair<string, string>(stage[i].Substring(1), Text(stage[++i])));

            foreach (PSObject obj in ReadObjects(file))
            {
                bool match = true;
                foreach (var f in filters)
                {
                    PSPropertyInfo p = obj.Properties[f.Key];
                    if (p == null || !string.Equals(Convert.ToString(p.Value), f.Value, StringComparison.OrdinalIgnoreCase)) match = false;
                }
                if (match) output.Add(obj);
            }
            return output;
        }

        private static List<PSObject> ReadObjects(string file)
        {
            var objects = new List<PSObject>();
            PSObject current = null;
            foreach (string line in File.ReadAllLines(file))
            {
                int eq = line.IndexOf('=');
                if (line.Trim().Length == 0 || eq < 0) { current = null; continue; }
                if (current == null) { current = new PSObject(); objects.Add(current); }
                current.Properties.Add(new PSPropertyInfo(line.Substring(0, eq).Trim(), line.Substring(eq + 1).Trim()));
            }
            return objects;
        }
    }
}
