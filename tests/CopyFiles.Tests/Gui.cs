using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using CopyFiles;
using Xunit;

// The windows share one message loop thread and one working folder.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CopyFiles.Tests
{
    /// <summary>
    /// An owner window on a thread of its own, as the program's window runs, and a user who
    /// answers Search Patterns with its OK button.
    /// </summary>
    static class Gui
    {
        static Form owner;

        public static Form Owner
        {
            get
            {
                if (owner == null)
                {
                    ManualResetEvent shown = new ManualResetEvent(false);
                    Thread thread = new Thread(() =>
                    {
                        Form form = new Form();
                        form.Shown += (s, e) => { owner = form; shown.Set(); };
                        Application.Run(form);
                    });
                    thread.IsBackground = true;
                    thread.SetApartmentState(ApartmentState.STA);
                    thread.Start();
                    Assert.True(shown.WaitOne(30000), "the owner window did not open");
                }
                return owner;
            }
        }

        public static string NewFolder()
        {
            string folder = Path.Combine(Path.GetTempPath(), "copyfiles-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }

        /// <summary>
        /// Writes a file, its folders first, with the last-write time given.
        /// </summary>
        public static void Write(string folder, string name, string text, DateTime written)
        {
            string path = Path.Combine(folder, name);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, text);
            File.SetLastWriteTime(path, written);
        }

        /// <summary>
        /// Runs the copy as the window does and presses OK in Search Patterns when it opens.
        /// </summary>
        public static void Copy(Copier.operationTracker tracker)
        {
            // The owner window first: its thread starts Windows Forms, which the user then asks
            // on that thread for the open dialog.
            Form parent = Owner;
            Thread user = new Thread(() =>
            {
                while (true)
                {
                    Form dialog = (Form)parent.Invoke(new Func<Form>(() => Application.OpenForms.OfType<ExtensionsForm>().FirstOrDefault(f => f.Visible)));
                    if (dialog != null)
                    {
                        // As a person would, once it has shown its patterns.
                        Thread.Sleep(300);
                        dialog.Invoke(new MethodInvoker(() => ((Button)dialog.Controls["okButton"]).PerformClick()));
                        return;
                    }
                    Thread.Sleep(50);
                }
            });
            user.IsBackground = true;
            user.Start();
            Copier.copyFiles(tracker, parent);
            Assert.True(user.Join(5000), "Search Patterns was not shown");
        }
    }
}
