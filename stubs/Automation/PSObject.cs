// Stand-in for the PowerShell objects of System.Management.Automation: PSObject with its
// properties, PSCredential, and the error PowerShell gives for a command it does not know.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Security;

namespace System.Management.Automation
{
    public class PSPropertyInfo
    {
        public PSPropertyInfo(string name, object value) { Name = name; Value = value; }
        public string Name { get; private set; }
        public object Value { get; set; }
    }

    // The properties of one object; names match ignoring case, and an unknown name gives null.
    public class PSMemberInfoCollection<T> : IEnumerable<T> where T : PSPropertyInfo
    {
        private readonly List<T> items = new List<T>();

        public T this[string name]
        {
            get
            {
                foreach (T item in items)
                    if (string.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase)) return item;
                return null;
            }
        }

        public void Add(T item) { items.Add(item); }
        public IEnumerator<T> GetEnumerator() { return items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return items.GetEnumerator(); }
    }

    public class PSObject
    {
        private readonly object baseObject;

        public PSObject() { }
        public PSObject(object obj) { baseObject = obj; }

        public PSMemberInfoCollection<PSPropertyInfo> Properties { get; } = new PSMemberInfoCollection<PSPropertyInfo>();

        // A wrapped value gives its own text; a property bag reads "@{A=1; B=2}" as in PowerShell.
        public override string ToString()
        {
            if (baseObject != null) return baseObject.ToString();
            var parts = new List<string>();
            foreach (PSPropertyInfo p in Properties) parts.Add(p.Name + "=" + p.Value);
            return "@{" + string.Join("; ", parts) + "}";
        }
    }

    public sealed class PSCredential
    {
        public PSCredential(string userName, SecureString password) { UserName = userName; Password = password; }
        public string UserName { get; private set; }
        public SecureString Password { get; private set; }
    }

    public class CommandNotFoundException : Exception
    {
        public CommandNotFoundException(string name)
            : base("The term '" + name + "' is not recognized as the name of a cmdlet, function, script file, or operable program. " +
                   "Check the spelling of the name, or if a path was included, verify that the path is correct and try again.") { }
    }
}
