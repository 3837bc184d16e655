// Stand-in for Microsoft.Deployment.WindowsInstaller, the Windows Installer's own custom-action API,
// which no package registry serves and whose host, the Windows Installer, this system lacks. It holds
// only what CustomActions calls; whoever plays the installer's part (examples/CustomActionHost, the
// tests) hands a Session the property store and the log.
using System;
using System.Collections.Generic;
using System.IO;

namespace Microsoft.Deployment.WindowsInstaller
{
    public enum ActionResult
    {
        Success,
        Failure,
    }

    /// <summary>
    /// Marks a method that the installer may call as a custom action.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    public sealed class CustomActionAttribute : Attribute
    {
    }

    /// <summary>
    /// The installer session: its properties and its log.
    /// </summary>
    public class Session
    {
        private readonly IDictionary<string, string> properties;
        private readonly TextWriter log;

        public Session(IDictionary<string, string> properties, TextWriter log)
        {
            this.properties = properties;
            this.log = log;
        }

        /// <summary>
        /// A property never set reads as the empty string, as in the installer.
        /// </summary>
        public string this[string property]
        {
            get
            {
                string value;
                return properties.TryGetValue(property, out value) ? value : "";
            }
            set { properties[property] = value; }
        }

        /// <summary>
        /// What the installer handed a deferred action: the "CustomActionData" property.
        /// </summary>
        public CustomActionData CustomActionData
        {
            get { return new CustomActionData(this["CustomActionData"]); }
        }

        public void Log(string msg)
        {
            log.WriteLine(msg);
        }

        public void Log(string format, params object[] args)
        {
            log.WriteLine(format, args);
        }
    }

    /// <summary>
    /// "KEY=value;KEY=value": each pair parts at its first '='.
    /// </summary>
    public class CustomActionData
    {
        private readonly string data;
        private readonly Dictionary<string, string> values = new Dictionary<string, string>();

        public CustomActionData(string data)
        {
            this.data = data;
            foreach (string pair in data.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int equals = pair.IndexOf('=');
                if (equals > 0)
                    values[pair.Substring(0, equals)] = pair.Substring(equals + 1);
            }
        }

        /// <summary>
        /// Null when the key is not in the data.
        /// </summary>
        public string this[string key]
        {
            get
            {
                string value;
                return values.TryGetValue(key, out value) ? value : null;
            }
        }

        public override string ToString()
        {
            return data;
        }
    }
}
