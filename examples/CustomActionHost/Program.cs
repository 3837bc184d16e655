// Does the installer's part and no more: makes a Session of the NAME=value properties given, calls
// the [CustomAction] method of the name given in the CustomActions library, and prints its log,
// its ActionResult and the properties it set.
// Usage: CustomActionHost.exe <action> [NAME=value ...]
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Microsoft.Deployment.WindowsInstaller;

namespace CustomActionHost
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length == 0)
            {
                Console.WriteLine("Usage: CustomActionHost.exe <action> [NAME=value ...]");
                return 2;
            }
            MethodInfo action = typeof(CopyFiles.CustomActions).Assembly.GetTypes()
                .SelectMany(t => t.GetMethods(BindingFlags.Public | BindingFlags.Static))
                .FirstOrDefault(m => m.Name == args[0] && m.IsDefined(typeof(CustomActionAttribute)));
            if (action == null)
            {
                Console.WriteLine("No custom action named " + args[0]);
                return 2;
            }

            Dictionary<string, string> properties = new Dictionary<string, string>();
            foreach (string argument in args.Skip(1))
            {
                int equals = argument.IndexOf('=');
                properties[equals < 0 ? argument : argument.Substring(0, equals)] = equals < 0 ? "" : argument.Substring(equals + 1);
            }
            Dictionary<string, string> given = new Dictionary<string, string>(properties);

            ActionResult result = (ActionResult)action.Invoke(null, new object[] { new Session(properties, Console.Out) });

            Console.WriteLine(result);
            foreach (KeyValuePair<string, string> property in properties)
            {
                string before;
                if (!given.TryGetValue(property.Key, out before) || before != property.Value)
                    Console.WriteLine(property.Key + "=" + property.Value);
            }
            return result == ActionResult.Success ? 0 : 1;
        }
    }
}
