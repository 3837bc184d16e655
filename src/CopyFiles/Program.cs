/*
 * Runs the windowed MainForm when started with no arguments and otherwise acts as a command-line
 * copier. Arguments are parsed with NDesk OptionSet into one Copier.operationTracker. That tracker
 * is the state shared between the copy, which runs on a thread-pool thread, and the ProgressForm
 * on the main thread. The main thread sleeps 10 ms, refreshes the form from the tracker and pumps
 * messages with DoEvents until the copy ends. It then collects any exception from the copy with
 * EndInvoke. If the source or target path is missing, usage text is printed on a console and the
 * process ends.
 */
using DalviRix.Common.Util;
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Linq;
using System.Runtime.InteropServices;
using System.IO;
using System.Reflection;
using System.Threading;
using NDesk.Options;
namespace CopyFiles
{
    static class Program
    {
        //Console Definitions
        [DllImport("kernel32")]
        static extern bool AllocConsole();
        [DllImport("kernel32")]
        static extern IntPtr GetConsoleWindow();
        [DllImport("kernel32")]
        static extern bool FreeConsole();
        [DllImport("kernel32", SetLastError = true)]
        static extern bool AttachConsole(int dwProcessId);

        /// <summary>
        /// Parameterless delegate: BeginInvoke runs a lambda on a thread-pool thread, and EndInvoke
        /// waits for it and rethrows any exception it threw.
        /// </summary>
        private delegate void Action();

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            // With no arguments the tool is purely windowed: MainForm's message loop runs on this
            // thread and the process exits once it closes.
            if (args.Length == 0)
            {
                Application.EnableVisualStyles();
                Application.SetCompatibleTextRenderingDefault(false);
                Application.Run(new MainForm());
                Environment.Exit(0);
                return;
            }
            // With arguments, a form-less message loop runs on a pool thread; Application.Exit
            // near the end stops it, and form.EndInvoke waits for it before the process exits.
            Action form = () => Application.Run();
            IAsyncResult ar = form.BeginInvoke(null, null);
            try
            {
                // One argument can't hold both a source and a target, so usage is shown; DieSyntax
                // ends the process and never returns.
                if (args.Length < 2)
                {
                    DieSyntax();
                }
                else
                {
                    // Defaults before parsing: copying files and restoring target dates are on and
                    // confirmation is off; the flags below can change them.
                    Copier.operationTracker tracker = new Copier.operationTracker();
                    tracker.copyFiles = true;
                    tracker.restoreTargetDates = true;
                    tracker.confirm = false;

                    // NDesk prototypes: a bare name is a flag whose handler gets null for the
                    // -name- form and a non-null value otherwise, so createrootfolder- inverts the
                    // test and keeps root-folder creation on only for a null value. A trailing
                    // colon takes an optional value, and <> receives each argument that matches no
                    // option.
                    OptionSet p = new OptionSet()
                      .Add("deletesourcefiles", val => tracker.deleteSourceFiles = !(val == null))
                       .Add("restoretargetdates", val => tracker.restoreTargetDates = !(val == null))
                      .Add("copyfiles", val => tracker.copyFiles = !(val == null))
                      .Add("startdate:", (v) =>
                      {
                          // A missing or unparsable date throws from DateTime.Parse and ends in
                          // the outer catch's error box; either date also turns the date filter
                          // on.
                          tracker.startDate = DateTime.Parse(v);
                          tracker.useDateFilter = true;
                      })
                      .Add("enddate:", (v) =>
                      {
                          tracker.endDate = DateTime.Parse(v);
                          tracker.useDateFilter = true;
                      }).Add("config:", (v) =>
                      {
                          if (v != null)
                          {
                              // Surrounding quotes are stripped, so "C:\cfg" in quotes becomes
                              // C:\cfg. The path goes to both the tracker and ExtensionsForm's
                              // static folder before its existence is checked.
                              string folder = v.StartsWith("\"") && v.EndsWith("\"") ? v.Substring(1, v.Length - 2) : v;
                              tracker.md5SourcePath = folder;
                              ExtensionsForm.folder = folder;
                              if (!Directory.Exists(ExtensionsForm.folder)) throw new DirectoryNotFoundException("The specified configuration path could not be found");
                          }
                      })
                      .Add("createrootfolder-", v => tracker.createRootFolder = v == null)
                      .Add("md5", v => tracker.md5 = !(v == null))
                      .Add("confirm", v => tracker.confirm = !(v == null))
                      .Add("sha1", v => tracker.sha1 = !(v == null))
                      .Add("<>", v =>
                      {
                          // Positional arguments fill the source first, then the target, and a
                          // third throws; sourcePaths must start as a non-null array for the
                          // Length check.
                          if (tracker.sourcePaths.Length == 0)
                              tracker.sourcePaths = new string[] { v };
                          else if (string.IsNullOrEmpty(tracker.targetPath))
                              tracker.targetPath = v;
                          else
                              throw new ArgumentException("Source path and target path were already set - unable to use argument '" + v + "'");
                      })
                      .Add("logpath:", v =>
                      {
                          if (v != null)
                          {
                              tracker.logPath = v.StartsWith("\"") && v.EndsWith("\"") ? v.Substring(1, v.Length - 2) : v;
                          }
                      });

                    // Handlers run in argument order, so a later occurrence of a flag overwrites
                    // an earlier one.
                    List<string> extra = p.Parse(args);
                    if (tracker.sourcePaths.Length == 0 || string.IsNullOrEmpty(tracker.targetPath))
                    {
                        DieSyntax();
                    }
                    // Logs go to the target folder unless -logpath was given.
                    if (string.IsNullOrEmpty(tracker.logPath)) tracker.logPath = tracker.targetPath;
                    if (string.IsNullOrEmpty(tracker.logPath)) tracker.logPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

                    // The form is created and pumped on this thread while the copy runs on a pool
                    // thread, and both read and write the same tracker.
                    using (ProgressForm copyProgressForm = new ProgressForm())
                    {
                        Action f = delegate () { Copier.copyFiles(tracker, copyProgressForm); };
                        IAsyncResult caller = f.BeginInvoke(null, null);
                        copyProgressForm.updateFromTracker(tracker);
                        copyProgressForm.Show();
                        // No Application.Run loop serves this form, so every 10 ms it is refreshed
                        // from the tracker, which also pushes the cancel button's state into
                        // tracker.cancel, and DoEvents handles clicks and repaints.
                        while (!caller.IsCompleted)
                        {
                            Thread.Sleep(10);
                            copyProgressForm.updateFromTracker(tracker);
                            Application.DoEvents();

                        };
                        try
                        {
                            // EndInvoke rethrows any exception from copyFiles; a message
                            // containing the lowercase text cancel counts as a user cancel and is
                            // not shown.
                            f.EndInvoke(caller);
                        }
                        catch (Exception ex)
                        {
                            if (!ex.Message.Contains("cancel"))
                                MessageBox.Show(ex.Message);
                        }
                        if (tracker.confirm)
                        {
                            if (tracker.cancel)
                            {
                                MessageBox.Show(copyProgressForm, "Copy operation was canceled.");
                            }
                            else
                            {
                                MessageBox.Show(copyProgressForm, "Done copying files!  Please check log file.");
                            }
                        }
                        copyProgressForm.Hide();
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: " + ex.Message);
            }
            Application.Exit();
            form.EndInvoke(ar);
            Environment.Exit(0);
        }

        private static void DieSyntax()
        {
            // AllocConsole gives this windowed process a console, so Console.Write has somewhere
            // to print.
            AllocConsole();
            Console.Write(@"Syntax: copyfiles <source path> <destination path>

The tool will copy files and restore dates by default.

You may optionally add any/all of the following command-line options:
-startdate[:<startdate>] -- Only handle files which were created or modified
                          after this date
-enddate[:<enddate>]     -- Only handle files which were created or modified
                          before this date
-deletesourcefiles-     -- Delete files specified as source
-copyfiles-            -- Disable copy feature (source files will not be
                          copied)
-restoretargetdates   -- Disable restoration of target dates(System dates will
                          change on target if copying files)
-md5                   -- MD5 hashes will be generated for source files
-confirm               -- Display confirmation screen
-createrootfolder-     -- Disables creation of a folder to represent the root
                          drive/share
-sha1                  -- SHA1 hashes will be generated for source files
-logpath[:<path>]      -- Specify output directory for error and hash logs
-config[:<path>]       -- Specify the config path - defaults to current dir

");
            // Waits for a key so the text stays readable, then ends the whole process, so no
            // caller continues past DieSyntax.
            Console.Write("< press any key >".PadLeft(40));
            Console.CursorVisible = false;
            Console.ReadKey();
            Environment.Exit(0);
        }

    }
}
