using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace Beta2PatchForJapan.Tests
{
    /// <summary>
    /// Runs the patch under Mono in the folder of its four files, with the installed components
    /// listed for the Windows Installer stand-in.
    /// </summary>
    public class Beta2PatchTests
    {
        /// <summary>
        /// These codes are matched against the first two tab-separated fields of each
        /// components.txt line, ignoring case.
        /// </summary>
        const string Product = "{758F43F0-2E79-4B98-82AD-566588A66548}";
        const string VB = "{5233597F-6238-4A25-85CE-6CFD94C28F98}";
        const string CS = "{AD0AC7C2-FFB3-46A1-86F8-A0B822401E55}";
        const string StartHere = "{6CC980F8-BD7D-4324-A720-69915A18F376}";

        /// <summary>
        /// xUnit makes a new instance for each test, so each test gets its own randomly named tree.
        /// </summary>
        readonly string root = Path.Combine(Path.GetTempPath(), "beta2patch-" + Guid.NewGuid().ToString("N"));

        public Beta2PatchTests()
        {
            // Each patch file holds "new " plus its own name, so an assertion can tell which file
            // landed at which target.
            foreach (string file in new[] { "vb-web.config", "cs-web.config", "StartHere.htm", "quickstart-web.config" })
                Write(Path.Combine("patch", file), "new " + file);
        }

        string Write(string name, string text)
        {
            string path = Path.Combine(root, name);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
            return path;
        }

        void Patch(params string[] components)
        {
            // Each argument is one line of the list: product code, component code and install
            // path, separated by tabs.
            string list = Write("components.txt", string.Join("\n", components));
            ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Beta2PatchForJapan.exe") + "\"")
            {
                WorkingDirectory = Path.Combine(root, "patch"),
                UseShellExecute = false,
            };
            // MONO_IOMAP=all lets Mono find files whose names differ in case, such as
            // cs/Web.config, and paths written with '\'.
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            start.EnvironmentVariables["WINDOWSINSTALLER_COMPONENTS"] = list;
            using (Process process = Process.Start(start))
            {
                process.WaitForExit();
                // Any nonzero exit fails the test before its file checks run.
                Assert.Equal(0, process.ExitCode);
            }
        }

        [Fact]
        public void RegisteredFilesAreReplacedAndLeftWritable()
        {
            // The read-only bit on the old vb file lets the test check that the program can still
            // replace it and that it clears the bit.
            string vb = Write("vb/web.config", "old");
            File.SetAttributes(vb, FileAttributes.ReadOnly);
            string cs = Write("cs/Web.config", "old");
            string startHere = Write("start/StartHere.htm", "old");
            string quickStart = Write("quick/web.config", "old");

            // The cs path ends in "/" and the StartHere entry names the file itself rather than
            // its folder; the quick folder is not listed at all.
            Patch(Product + "\t" + VB + "\t" + Path.Combine(root, "vb"),
                  Product + "\t" + CS + "\t" + Path.Combine(root, "cs") + "/",
                  Product + "\t" + StartHere + "\t" + startHere);

            Assert.Equal("new vb-web.config", File.ReadAllText(vb));
            Assert.Equal(0, (int)(File.GetAttributes(vb) & FileAttributes.ReadOnly));
            Assert.Equal("new cs-web.config", File.ReadAllText(cs));
            Assert.Equal("new StartHere.htm", File.ReadAllText(startHere));
            // The quickstart component is absent from the list, so its file must keep its old
            // text.
            Assert.Equal("old", File.ReadAllText(quickStart));
        }

        [Fact]
        public void MissingTargetIsNotCreated()
        {
            // The component folder exists but holds no web.config, and the test expects none to be
            // created there.
            Directory.CreateDirectory(Path.Combine(root, "vb"));
            Patch(Product + "\t" + VB + "\t" + Path.Combine(root, "vb"));
            Assert.Empty(Directory.GetFiles(Path.Combine(root, "vb")));
        }
    }
}
