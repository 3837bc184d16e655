// Stand-in for WindowsInstaller.Installer, the Windows Installer's COM automation object, which this
// system lacks along with COM itself: Microsoft.VisualBasic's CreateObject("WindowsInstaller.Installer")
// makes this class by its full name. Only ComponentPath, which Beta2PatchForJapan calls.
// The installed components are listed in the text file that the environment variable
// WINDOWSINSTALLER_COMPONENTS names, a line per component: product code, component code and path,
// separated by tabs.
using System;
using System.IO;

namespace WindowsInstaller
{
    public class Installer
    {
        /// <summary>
        /// Where the component of the product is installed; the empty string when it is not.
        /// </summary>
        public string get_ComponentPath(string product, string component)
        {
            string list = Environment.GetEnvironmentVariable("WINDOWSINSTALLER_COMPONENTS");
            if (string.IsNullOrEmpty(list))
                return "";
            foreach (string line in File.ReadAllLines(list))
            {
                string[] fields = line.Split('\t');
                if (fields.Length == 3 && string.Equals(fields[0], product, StringComparison.OrdinalIgnoreCase)
                    && string.Equals(fields[1], component, StringComparison.OrdinalIgnoreCase))
                    return fields[2];
            }
            return "";
        }
    }
}
