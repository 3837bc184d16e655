using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading.Tasks;
using Xunit;

namespace CopyFiles.Tests
{
    /// <summary>
    /// Runs the built CopyFiles.exe under Mono as a user does; Main ends with Environment.Exit.
    /// </summary>
    public class CommandLineTests
    {
        static Process Start(string folder, string arguments)
        {
            ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CopyFiles.exe") + "\" " + arguments)
            {
                WorkingDirectory = folder,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            return Process.Start(start);
        }

        static void Run(string program, string arguments)
        {
            using (Process process = Process.Start(new ProcessStartInfo(program, arguments) { UseShellExecute = false }))
                process.WaitForExit();
        }

        /// <summary>
        /// Runs a copy to its end, pressing OK in Search Patterns as a user does; gives the exit code
        /// and what the program wrote to standard error.
        /// </summary>
        static int Copy(string folder, string arguments, out string errors)
        {
            using (Process process = Start(folder, arguments))
            {
                try
                {
                    // Both pipes are drained as the program runs, so that it never blocks on a full one.
                    Task<string> output = process.StandardOutput.ReadToEndAsync(), error = process.StandardError.ReadToEndAsync();
                    // Pressed again if the dialog was not ready for the first press.
                    for (int second = 0; second < 60 && !process.WaitForExit(1000); second++)
                        Run("xdotool", "search --onlyvisible --name \"Search Patterns\" mousemove --window %1 166 302 click 1");
                    Assert.True(process.HasExited, "CopyFiles did not end");
                    Assert.True(Task.WaitAll(new Task[] { output, error }, 10000), "CopyFiles' output did not end");
                    errors = error.Result;
                    return process.ExitCode;
                }
                finally
                {
                    if (!process.HasExited)
                        process.Kill();
                }
            }
        }

        [Fact]
        public void CopiesFilesNewerThanTheStartDateAndLogsTheirMD5()
        {
            string folder = Gui.NewFolder(), source = Path.Combine(folder, "source"), target = Path.Combine(folder, "target");
            Gui.Write(source, "old.txt", "old", new DateTime(2020, 1, 1));
            Gui.Write(source, "sub/new.txt", "new", new DateTime(2024, 6, 1));

            string arguments = source + " " + target + " -md5 -startdate:2023-01-01";
            string errors;
            int exitCode;
            // Mono's Windows Forms now and then spoils a run on its own, and the user clears the
            // target and runs it again: it aborts (134, SIGSEGV in libX11) as Search Patterns opens
            // or at exit; its X11 driver throws on the program's second message loop thread, which
            // Main rethrows at its end (1); or the run ends as canceled with nothing copied (0, no
            // target), the progress window's Cancel button having read as disabled while Search
            // Patterns held that window disabled.
            int run = 0;
            do
            {
                if (Directory.Exists(target))
                    Directory.Delete(target, true);
                exitCode = Copy(folder, arguments, out errors);
            }
            while (++run < 3 && (exitCode == 134 || exitCode == 1 && errors.Contains("System.Windows.Forms.XplatUIX11") || exitCode == 0 && !Directory.Exists(target)));
            Assert.True(exitCode == 0, "exit code " + exitCode + ": " + errors);

            string copied = Path.Combine(target, source.TrimStart('/'));
            Assert.Equal("new", File.ReadAllText(Path.Combine(copied, "sub", "new.txt")));
            Assert.False(File.Exists(Path.Combine(copied, "old.txt")));
            Assert.Equal(new[] { "\"PATH\",\"MD5\"", "\"" + source.Replace('/', '\\') + "\\sub\\new.txt\",\"22af645d1859cb5ca6da0c484f1f37ea\"" },
                File.ReadAllLines(Path.Combine(target, "Hashes.log")));
        }

        [Fact]
        public void MissingTargetPrintsTheSyntaxAndWaitsForAKey()
        {
            using (Process process = Start(Gui.NewFolder(), "onlyone"))
            {
                process.StandardInput.Write("x");
                process.StandardInput.Close();
                StringBuilder output = new StringBuilder();
                Task shown = Task.Run(() =>
                {
                    int c;
                    while (!output.ToString().EndsWith("< press any key >") && (c = process.StandardOutput.Read()) >= 0)
                        output.Append((char)c);
                });
                Assert.True(shown.Wait(30000), "no syntax text");
                Assert.StartsWith("Syntax: copyfiles <source path> <destination path>", output.ToString());
                Assert.EndsWith("< press any key >", output.ToString());

                // Under Mono, Environment.Exit with Main's message loop still running on another
                // thread may hang or abort: the end is not waited on.
                if (!process.WaitForExit(10000))
                    process.Kill();
            }
        }
    }
}
