/*
 * Copies or surveys files from a list of sources into a target folder, with one operationTracker
 * holding the settings, counters, log writers and cancel flag for the whole run. The public
 * copyFiles resets the counters and asks for search patterns through a dialog unless MD5 matching
 * is on. It then reads each source as a folder, a single path, or a .txt list of entries. Folders
 * are walked recursively by the private copyFiles overload, and each file is queued as a WorkSet
 * item that runs copyFile. copyFile removes duplicates, applies the pattern, date, extension and
 * hash filters, builds the target path and copies through CopyFileExW. Shared counters change
 * through Interlocked and the writers change under locks; a static count of queued items lets the
 * public method wait for all work before it closes the writers.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Runtime.InteropServices;

using System.Collections.Generic;
using System.Windows.Forms;
using TaldetorDiscovery.win32api;
using TaldetorDiscovery;

namespace CopyFiles
{
    /// <summary>
    /// depends on the FileSystem Library from TaldetorDiscovery
    /// </summary>
    public class Copier
    {
        /// <summary>
        /// The tracker is passed as the callback data, in a GCHandle, and the cancel flag is
        /// passed by reference; the callback aborts the copy once the tracker is cancelled.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = true, CharSet = CharSet.Unicode)]
        static extern bool CopyFileExW(string ExistingFileName, string NewFileName, CopyProgressRoutine ProgressRoutine, IntPtr tracker, ref bool Cancel,  uint CopyFlags);

        /// <summary>
        /// Signature of the progress routine CopyFileExW calls during a copy; the last argument
        /// gets back the IntPtr passed as the tracker, so copyFileExWCallback can reach the
        /// operationTracker without any static state.
        /// </summary>
        delegate uint CopyProgressRoutine(
            long TotalFileSize,
            long TotalBytesTransferred,
            long StreamSize,
            long StreamBytesTransferred,
            uint dwStreamNumber,
            uint dwCallbackReason,
            IntPtr hSourceFile,
            IntPtr hDestinationFile,
            IntPtr tracker);

        /// <summary>
        /// Copy flags for CopyFileExW; only COPY_FILE_FAIL_IF_EXISTS is passed, so an existing
        /// target makes the call fail instead of being overwritten, which is what the rename loop
        /// in copyFile relies on.
        /// </summary>
        const uint COPY_FILE_ALLOW_DECRYPTED_DESTINATION = 0x00000008;
        const uint COPY_FILE_FAIL_IF_EXISTS = 0x00000001;
        const uint COPY_FILE_OPEN_SOURCE_FOR_WRITE = 0x00000004;
        const uint COPY_FILE_RESTARTABLE = 0x00000002;

        /// <summary>
        /// Callback reasons reported to the progress routine; copyFileExWCallback does not look at
        /// the reason, so chunk and stream-switch calls get the same answer.
        /// </summary>
        const uint CALLBACK_CHUNK_FINISHED = 0x00000000;
        const uint CALLBACK_STREAM_SWITCH = 0x00000001;

        /// <summary>
        /// Return codes for the progress routine; copyFileExWCallback returns only
        /// PROGRESS_CONTINUE or PROGRESS_CANCEL.
        /// </summary>
        const uint PROGRESS_CONTINUE = 0;
        const uint PROGRESS_CANCEL = 1;
        const uint PROGRESS_STOP = 2;
        const uint PROGRESS_QUIET = 3;

        /// <summary>
        /// One instance is shared by the entry call and every queued work item of a run, so its
        /// counters are changed with Interlocked and its writers under their own locks.
        /// </summary>
        public class operationTracker
        {
            /// <summary>
            /// Used as a set of every path already seen, folders as well as files; the values are
            /// always null, and TryAdd locks on this dictionary itself. Its comparer is the default
            /// ordinal one, so paths that differ only in case count as different entries.
            /// </summary>
            public Dictionary<string, object> files = new Dictionary<string, object>();
            public Dictionary<string, object> folders = new Dictionary<string, object>();

            private string _status = "";
            /// <summary>
            /// Number of leading folder names copyFile strips from the source directory before
            /// placing it under the target; 0 keeps the whole path, and a value larger than the
            /// depth strips every folder.
            /// </summary>
            int _folderLevelToExcludeFromReplication = 0;
            public int folderLevelToExcludeFromReplication
            {
                get { return _folderLevelToExcludeFromReplication; }
                set { _folderLevelToExcludeFromReplication = value; } 
            }
            
            /// <summary>
            /// Progress text that the copy methods overwrite as they move between phases; only code
            /// in this assembly or in subclasses can set it.
            /// </summary>
            public string status
            {
                get{ return _status; }
                protected internal set { _status = value; }
            }
            
            /// <summary>
            /// Counters reset at the start of the public copyFiles; the excludedBy counters are not
            /// reset there, so they add up over repeated runs with the same tracker.
            /// </summary>
            public long filesCopied = 0;
            public long bytesCopied = 0;
            public long excludedByDateFilter = 0, excludedByExtensionExclusionFilter = 0;
            public long excludedByDateFilterSize = 0, excludedByExtensionExclusionFilterSize = 0;
            /// <summary>
            /// When false, the run only gathers statistics: copyFile creates no folders and copies
            /// nothing, and it counts each file that passes the filters as copied, using the source
            /// size.
            /// </summary>
            public bool copyFiles = true;
            /// <summary>
            /// The source is deleted only after CopyFileExW reported success for it in this run.
            /// </summary>
            public bool deleteSourceFiles = false;
            /// <summary>
            /// md5 and sha1 choose which digests generateFileHashes computes and so which columns
            /// Hashes.log gets; md5Matching also forces MD5.
            /// </summary>
            public bool md5 = false;
            public bool sha1 = false;
            public bool restoreTargetDates = true;
            /// <summary>
            /// When false and files are copied, the drive or share root of the source path is
            /// dropped under the target; otherwise the root is kept as a folder name with
            /// characters invalid in a file name and any backslash removed.
            /// </summary>
            public bool createRootFolder = true;
            /// <summary>
            /// Public so it can be passed by ref to CopyFileExW; the cancel property reads and
            /// writes this same field.
            /// </summary>
            public bool _cancel = false;
            public long filesFoundCount = 0;
            public long filesHashedCount = 0;
            public long filesHashedSize = 0;
            public long filesFoundSize = 0;

            /// <summary>
            /// Suffixes tested with EndsWith, ignoring case; the text is not required to start with
            /// a dot, so "bak" also excludes "notes.xbak".
            /// </summary>
            public string[] excludeFileExtensions = new string[0];

            /// <summary>
            /// Each entry is a folder, a single file, or a .txt file that lists one such entry per
            /// line.
            /// </summary>
            public string[] sourcePaths = new string[0];
            public string targetPath;
            public string logPath;
            public bool useDateFilter;
            public DateTime startDate;
            public DateTime endDate;
            public IWin32Window ownerWindow;
            /// <summary>
            /// Set by the public copyFiles to the WorkSet of the source path being processed;
            /// queueCopyFile adds its items to whichever WorkSet is current.
            /// </summary>
            public WorkSet workset;

            /// <summary>
            /// One lock per writer, so CopyFile.log, Hashes.log and Times.log can be written
            /// independently; each writer is opened on its first use.
            /// </summary>
            public object hashWriterLock = new object();
            public object fileWriterLock = new object();
            private object timesWriterLock = new object();
            public TextWriter fileWriter = null;
            public TextWriter hashWriter = null;
            private StreamWriter timesWriter = null;
            public bool confirm;
            public bool isComplete;
            /// <summary>
            /// Wildcard patterns chosen in the ExtensionsForm that every copied file must match;
            /// they stay null when md5Matching is set, which is why every check of them is guarded
            /// by !md5Matching.
            /// </summary>
            public string[] patterns;
            /// <summary>
            /// Keyed by the raw digest bytes with a byte-array comparer, so a digest computed from
            /// a file can be looked up directly; the values hold the hex text as read.
            /// </summary>
            public SortedDictionary<byte[], string> md5SourceList;
            public string md5SourcePath;

            /// <summary>
            /// Throws OperationCanceledException so loops unwind at the next check; in copyFile the
            /// exception is caught and logged like any other error, and in the public copyFiles it
            /// is wrapped in a plain Exception.
            /// </summary>
            public void checkCanceled()
            {
                if (cancel)
                    throw new OperationCanceledException();
            }
            public bool cancel
            {
                get { return _cancel; }
                protected internal set { _cancel = value; }
            }

            /// <summary>
            /// The setter splits on single spaces and drops empty pieces, so ".tmp  .bak " gives
            /// [".tmp", ".bak"]; the getter joins them back with one space.
            /// </summary>
            public string combinedExcludeFileExtension
            {
                get { return String.Join(" ", excludeFileExtensions); }
                set
                {
                    {
                        List<string> newExtensions = new List<string>();

                        foreach (string extension in value.Split(new char[] {' ' } ))
                        {
                            if (!string.IsNullOrEmpty(extension.Trim()))
                                newExtensions.Add(extension);
                        }


                        excludeFileExtensions = newExtensions.ToArray();
                    }
                }
            }
            
            /// <summary>
            /// On the first call it opens CopyFile.log in append mode under logPath, falling back
            /// to targetPath and then to the folder of the running assembly, and creates that
            /// folder first. Open and write both happen under the lock, so two threads cannot each
            /// open their own writer.
            /// </summary>
            public void threadSafeLogLine(string value)
            {
                lock (fileWriterLock)
                {
                    if (fileWriter == null)
                    {
                        if (string.IsNullOrEmpty(logPath))
                            logPath = targetPath;

                        if (string.IsNullOrEmpty(logPath))
                            logPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

                        Directory.CreateDirectory(logPath.TrimEnd(new char[] { '\\' }));
                        fileWriter = new StreamWriter(logPath.TrimEnd(new char[] { '\\' }) + "\\CopyFile.log", true);
                    }

                    fileWriter.WriteLine(value);
                }
            }
            /// <summary>
            /// Same lazy open and fallback as threadSafeLogLine, but writing to Times.log under its
            /// own lock.
            /// </summary>
            public void threadSafeLogTimes(string value)
            {
                lock (timesWriterLock)
                {
                    if (timesWriter == null)
                    {
                        if (string.IsNullOrEmpty(logPath))
                            logPath = targetPath;

                        if (string.IsNullOrEmpty(logPath))
                            logPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

                        Directory.CreateDirectory(logPath.TrimEnd(new char[] { '\\' }));
                        timesWriter = new StreamWriter(logPath.TrimEnd(new char[] { '\\' }) + "\\Times.log", true);
                    }

                    timesWriter.WriteLine(value);
                }
            }

            /// <summary>
            /// Appends one CSV row per file to Hashes.log. An empty or null dictionary returns
            /// before anything is opened, so no file appears when no hash is selected. The header
            /// is written only when the writer is opened, from the keys of that first call, for
            /// example "PATH","MD5","SHA1". Rows line up with it as long as every call passes the
            /// same keys, which holds while md5, sha1 and md5Matching stay unchanged. The path has
            /// its quotes doubled; the hex values need no escaping. After the writer is closed at
            /// the end of a source path, the next call reopens it and writes another header.
            /// </summary>
            public void threadSafeWriteFileHashes(string path, Dictionary<string, string> hashes)
            {
                if (hashes == null || hashes.Count == 0)
                    return;

                lock (hashWriterLock)
                {
                    if (hashWriter == null)
                    {
                        if (string.IsNullOrEmpty(logPath))
                            logPath = targetPath;

                        if (string.IsNullOrEmpty(logPath))
                            logPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

                        Directory.CreateDirectory(logPath.TrimEnd(new char[] { '\\' }));
                        hashWriter = new StreamWriter(logPath.TrimEnd(new char[] { '\\' }) + "\\Hashes.log", true);

                        hashWriter.Write("\"PATH\"");
                        foreach (KeyValuePair<string, string> kvp in hashes)
                        {
                            hashWriter.Write(",\"" + kvp.Key + "\"");
                        }
                        hashWriter.WriteLine();
                    }

                    hashWriter.Write("\"" + path.Replace("\"", "\"\"") + "\"");
                    foreach (KeyValuePair<string, string> kvp in hashes)
                    {
                        hashWriter.Write(",\"" + kvp.Value + "\"");
                    }
                    hashWriter.WriteLine();
                }
            }
            
            bool _generateNewName = false;

            /// <summary>
            /// When a target file already exists, copyFile retries with numbered names instead of
            /// logging the copy as failed.
            /// </summary>
            public bool generateNewName
            {
                get { return _generateNewName; }
                set { _generateNewName = value; }
            }

            /// <summary>
            /// Returns true when the path ends with any non-empty entry of excludeFileExtensions;
            /// an empty list excludes nothing.
            /// </summary>
            internal bool checkExtensions(string p)
            {
                foreach (string extension in excludeFileExtensions)
                {
                    if(!string.IsNullOrEmpty(extension) && p.EndsWith(extension, StringComparison.InvariantCultureIgnoreCase))
                    {
                        return true;
                    }
                }
                return false;
            }

            /// <summary>
            /// Entries from index min on are wildcard patterns matched against the whole trimmed
            /// path; min defaults to 1 because index 0 of a "folder|pattern|pattern" split is the
            /// folder. With no entries past min, every path passes. For example, ["C:\\data",
            /// "*.doc"] accepts "C:\\data\\a.doc", since the leading * covers the folders.
            /// </summary>
            internal bool checkPatterns(string[] pathAndSearchPatterns, string p, int min = 1)
            {
                if(pathAndSearchPatterns.Length <= min)
                    return true;

                for (int i = min; i < pathAndSearchPatterns.Length; i++)
                {
                    string pattern = pathAndSearchPatterns[i];
                    if (!string.IsNullOrEmpty(pattern) && Copier.Like(p.Trim(), pattern.Trim()))
                    {
                        return true;
                    }
                }
                return false;
            }

            /// <summary>
            /// Records a skipped item and updates its counters once per path. Found counts grow
            /// only for files, and pattern exclusions go into the same counters as extension
            /// exclusions. copyFile passes skipDuplicateCheck and skipFoundIncrement because it has
            /// already recorded and counted the file.
            /// </summary>
            public void TryAdd(FileSystem.Win32FindData file, filters filter, bool skipDuplicateCheck = false, bool skipFoundIncrement = false)
            {
                if(skipDuplicateCheck || TryAdd(file.FullName))
                {
                    if (!skipFoundIncrement && file.IsFile)
                    {
                        Interlocked.Increment(ref filesFoundCount);
                        Interlocked.Add(ref filesFoundSize, file.Size);
                    }
                    switch (filter)
                    {
                        case filters.date:
                            Interlocked.Increment(ref excludedByDateFilter);
                            Interlocked.Add(ref excludedByDateFilterSize, file.Size);
                            break;
                        case filters.extension:
                            Interlocked.Increment(ref excludedByExtensionExclusionFilter);
                            Interlocked.Add(ref excludedByExtensionExclusionFilterSize, file.Size);
                            break;
                        case filters.pattern:
                            Interlocked.Increment(ref excludedByExtensionExclusionFilter);
                            Interlocked.Add(ref excludedByExtensionExclusionFilterSize, file.Size);
                            break;
                        case filters.duplicate:
                            // no stat action
                            break;
                        default:
                            break;
                    }
                }
            }

            /// <summary>
            /// Returns true only the first time a path is seen; folders go through it too, so a
            /// folder reached twice is walked once.
            /// </summary>
            public bool TryAdd(string path)
            {
                lock (files)
                {
                    if (!files.ContainsKey(path))
                    {
                        files.Add(path, null);
                        return true;
                    }
                    return false;
                }
            }

            /// <summary>
            /// The kind of exclusion passed to TryAdd; duplicate changes no counter.
            /// </summary>
            public enum filters
            {
                date,
                extension,
                pattern,
                duplicate
            }

            private bool _md5Matching;

            public bool md5Matching
            {
                get { return _md5Matching; }
                set { _md5Matching = value; }
            }

            /// <summary>
            /// Reuses or creates the digest list and fills it from md5SourcePath, one hex digest
            /// per non-empty line. An ArgumentException raised while adding a line is ignored; this
            /// includes the one SortedDictionary.Add throws for a repeated digest, so repeated
            /// lines load once.
            /// </summary>
            public void loadMD5List()
            {
                if(md5SourceList== null)
                    md5SourceList = new SortedDictionary<byte[], string>(Helper.ByteArrayComparer.Singleton);
                else
                    md5SourceList.Clear();

                if(string.IsNullOrEmpty(md5SourcePath) || !File.Exists(md5SourcePath))
                    throw new ArgumentException("Could not load MD5 sources");

                using(StreamReader sr = new StreamReader(md5SourcePath))
                {
                    while(!sr.EndOfStream)
                    {
                        string hash = sr.ReadLine().Trim();
                        if(!string.IsNullOrEmpty(hash))
                        {
                            try
                            {
                                md5SourceList.Add(CopyFiles.HexConverter.Convert(hash), hash);
                            }
                            catch(ArgumentException)
                            { }
                        }
                    }
                }
            }

        }
        /// <summary>
        /// Static, so it counts pending work items for every tracker in the process; queueCopyFile
        /// raises it before queuing and each item lowers it in its finally block.
        /// </summary>
        static long queuedItems = 0;
        /// <summary>
        /// Entry point for a run. parentWindow may be a Form owned by another thread, so the
        /// pattern dialog is shown through Invoke in that case. The method returns early with
        /// cancel set when the dialog is not confirmed; otherwise it processes every source path
        /// before returning.
        /// </summary>
        public static void copyFiles(operationTracker tracker, IWin32Window parentWindow)
        {
            string currentFilter = "";

            tracker.status = "Initializing";
            tracker.filesCopied = 0;
            tracker.bytesCopied = 0;
            tracker.filesFoundCount = 0;
            tracker.filesFoundSize = 0;
            tracker.filesHashedSize = 0;
            tracker.filesHashedCount = 0;
            // The start date is truncated to midnight and the end date moved to 23:59:59 of its
            // own day, so a whole end day is included; DateTime.MinValue as the end date means no
            // upper limit.
            tracker.startDate = tracker.startDate.Date;
            if (tracker.endDate == DateTime.MinValue)
                tracker.endDate = DateTime.MaxValue;
            else
                tracker.endDate = tracker.endDate.Date.Add(new TimeSpan(23, 59, 59));

            // A missing target becomes an empty string, so the string calls below never see null.
            if (string.IsNullOrEmpty(tracker.targetPath))
            {
                tracker.targetPath = "";
            }

            if (tracker.sourcePaths == null || tracker.sourcePaths.Length == 0)
            {
                throw new ArgumentException("You most provide one or more source paths");
            }

            // MD5 matching needs a digest list and skips the pattern dialog, leaving patterns
            // null.
            if(tracker.md5Matching)
            {
                if(!string.IsNullOrEmpty(tracker.md5SourcePath))
                {
                    tracker.loadMD5List();
                }
                else
                    throw new ArgumentException("MD5 sources not found");
            }
            else if(!tracker.md5Matching)
            {
                ExtensionsForm ef = new ExtensionsForm();
                DialogResult dr;
                if (parentWindow is Form)
                {
                    // Invoke needs a created window handle, so this polls every 100 ms until the
                    // owner form has one.
                    while (!((Form)parentWindow).IsHandleCreated) { System.Threading.Thread.Sleep(100); }

                    dr = (DialogResult)((Form)parentWindow).Invoke(new TaldetorDiscovery.win32api.Func<IWin32Window, DialogResult>(ef.ShowDialog), parentWindow);
                }
                else
                    dr = ef.ShowDialog(parentWindow);
                if (dr != DialogResult.OK)
                {
                    tracker.cancel = true;
                    return;
                }
                tracker.patterns = ef.SearchPatterns.ToArray();
            }

            // Each source path gets its own WorkSet, disposed when the using block ends, and
            // tracker.workset points at it so queued copies land in it.
            foreach (string sourcePath in tracker.sourcePaths)
            {
                FileSystem.WIN32_FIND_DATA sourceData = new FileSystem.WIN32_FIND_DATA(sourcePath);
                bool isdir = ((sourceData.attributes & FileSystem.FileAttributes.Directory) == FileSystem.FileAttributes.Directory);

                using (WorkSet workset = new WorkSet())
                {
                    try
                    {
                        tracker.workset = workset;
                        TextReader sourceFiles = null;

                        try
                        {
                            // A .txt path that is not a folder is read as a list of entries;
                            // anything else is wrapped in a one-line reader, so the same loop
                            // handles both.
                            if (!isdir && sourcePath.EndsWith(".txt", StringComparison.InvariantCultureIgnoreCase))
                            {
                                sourceFiles = new StreamReader(sourcePath);
                            }
                            else
                            {
                                sourceFiles = new StringReader(sourcePath);
                            }

                            // The trailing backslash is stored back into tracker.targetPath, so
                            // later source paths and the copy methods all see it.
                            if (!string.IsNullOrEmpty(tracker.targetPath) && !tracker.targetPath.EndsWith("\\"))
                            {
                                tracker.targetPath = tracker.targetPath + "\\";
                            }

                            FileSystem.Win32FindData dir = null;

                            // The body runs at least once, and Peek returning -1 ends it once the
                            // reader has no more lines.
                            do
                            {
                                tracker.status = "Reading file list";
                                
                                currentFilter = sourceFiles.ReadLine();
                                // An empty list file has no line at all.
                                if (currentFilter == null)
                                    break;

                                tracker.checkCanceled();

                                // One pair of surrounding quotes is removed, so list lines may
                                // quote paths that contain spaces.
                                if (currentFilter.StartsWith("\"") && currentFilter.EndsWith("\""))
                                    currentFilter = currentFilter.Substring(1,
                                        currentFilter.Length - 2);

                                // "src>>name" copies one file to an explicit name. A relative name
                                // goes under the target, and a separator at index 0 falls through
                                // to the plain path case.
                                if (currentFilter.Contains(">>"))
                                {
                                    int separator = currentFilter.IndexOf(">>");
                                    if (separator > 0)
                                    {
                                        string rename = currentFilter.Substring(separator + 2);
                                        currentFilter = currentFilter.Substring(0, separator);
                                        // The rename is resolved against the target, so with
                                        // target "D:\\out\\" the line "C:\\a.txt>>b.txt" copies to
                                        // "D:\\out\\b.txt", while a rooted rename is used as
                                        // given.
                                        queueCopyFile(null, currentFilter, tracker.targetPath,
                                                    tracker.useDateFilter, tracker.startDate, tracker.endDate, tracker, (Path.IsPathRooted(rename)
                                                    ? rename
                                                    : tracker.targetPath.TrimEnd(new char[] { '\\' }) + '\\' + rename));
                                        continue;
                                    }
                                }
                                else if (currentFilter.Contains("|") || currentFilter.Contains(">"))
                                {
                                    // Text after " -> " or " > " is dropped, so only the source
                                    // part is kept, and a line without '|' goes on as a plain path.
                                    int separator = currentFilter.IndexOf(" -> ");
                                    if (separator > 0)
                                    {
                                        currentFilter = currentFilter.Substring(0, separator);

                                    }
                                    else
                                    {
                                        separator = currentFilter.IndexOf(" > ");
                                        if (separator > 0)
                                        {
                                            currentFilter = currentFilter.Substring(0, separator);
                                        }
                                    }
                                    // A line such as "C:\\data|*.doc|*.xls" becomes a folder
                                    // followed by its own patterns, which the walk keeps for every
                                    // subfolder.
                                    separator = currentFilter.IndexOf("|");
                                    if (separator > 0)
                                    {
                                        string[] pathAndSearchPatterns = currentFilter.Split(new char[] { '|' });

                                        currentFilter = pathAndSearchPatterns[0];
                                        // A missing folder is only logged, and the line is done.
                                        if (Directory.Exists(currentFilter))
                                        {
                                            // The whole split array goes to the walk, which reads
                                            // the folder from index 0 and the patterns from index
                                            // 1 on.
                                            copyFiles(null, pathAndSearchPatterns, tracker.targetPath, tracker.useDateFilter, tracker.startDate, tracker.endDate, tracker);
                                            continue;
                                        }
                                        else
                                        {
                                            tracker.threadSafeLogLine("Source folder Not Found: " + currentFilter);
                                            continue;
                                        }
                                    }
                                }
                                // A plain path that is a folder is walked once, thanks to TryAdd;
                                // anything else, including a path that does not exist, is queued,
                                // and copyFile logs it as not found.
                                if (!currentFilter.Contains("|"))
                                {
                                    dir = FileSystem.Win32FindData.TryGet(currentFilter);
                                    if (dir != null && dir.IsDirectory)
                                    {
                                        if(tracker.TryAdd(currentFilter))
                                            copyFiles(dir, new string[] { currentFilter }, tracker.targetPath, tracker.useDateFilter, tracker.startDate, tracker.endDate, tracker);
                                    }
                                    else
                                        queueCopyFile(dir, currentFilter, tracker.targetPath, tracker.useDateFilter, tracker.startDate, tracker.endDate, tracker);
                                }

                                tracker.checkCanceled();
                            } while (sourceFiles.Peek() != -1);
                        }
                        catch (IOException ioe)
                        {
                            // Every failure, cancellation included, leaves the method as a plain
                            // Exception whose message names the list line being processed.
                            throw new Exception("Unexpected IO Error (" + currentFilter + ") :" + ioe.ToString(), ioe);
                        }
                        catch (Exception e)
                        {
                            throw new Exception("Unexpected Error (" + currentFilter + ") :" + e.ToString(), e);
                        }
                        finally
                        {
                            if (sourceFiles != null)
                                sourceFiles.Close();
                        }
                    }
                    finally
                    {
                        // Waits, polling every 500 ms, until no queued item remains, for any
                        // tracker, and then closes the log and hash writers; a later write opens
                        // them again.
                        while(Interlocked.Read(ref queuedItems) > 0)
                            System.Threading.Thread.Sleep(500);

                        lock (tracker.fileWriterLock)
                        {
                            if (tracker.fileWriter != null)
                            {
                                tracker.fileWriter.Close();
                                tracker.fileWriter = null;
                            }
                        }

                        lock (tracker.hashWriterLock)
                        {
                            if (tracker.hashWriter != null)
                            {
                                tracker.hashWriter.Close();
                                tracker.hashWriter = null;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The counter is raised before the item is added, so the wait in copyFiles cannot see zero
        /// while this item is pending. The extension check runs inside the item; an excluded file
        /// is counted but not recorded in files, so it adds nothing to the found counts.
        /// </summary>
        private static WorkSet.workItemTracker queueCopyFile(FileSystem.Win32FindData file, string sourceFileName, string targetPath, bool useDateFilter, DateTime startDate, DateTime endDate, operationTracker tracker, string newName = null)
        {
            Interlocked.Increment(ref queuedItems);
            return tracker.workset.AddWorkItem((state) =>
            {
                try
                {
                    if (tracker.checkExtensions(sourceFileName))
                    {
                        var info = file ?? FileSystem.Win32FindData.TryGet(sourceFileName);

                        Interlocked.Increment(ref tracker.excludedByExtensionExclusionFilter);
                        if(info != null)
                            Interlocked.Add(ref tracker.excludedByExtensionExclusionFilterSize, info.Size);

                    }
                    else
                        copyFile(file, sourceFileName, targetPath, tracker.useDateFilter, tracker.startDate, tracker.endDate, tracker, newName);
                }
                finally
                {
                    Interlocked.Decrement(ref queuedItems);
                }
            });
        }

        /// <summary>
        /// newName, when given, is the full path of the copy, in place of the source's folders
        /// under the target.
        /// </summary>
        private static void copyFile(FileSystem.Win32FindData file, string sourceFileName, string targetPath, bool useDateFilter, DateTime startDate, DateTime endDate, operationTracker tracker, string newName = null)
        {
            // Any exception in the steps below, cancellation included, ends in the outer catch and
            // is logged against this file, so one file's failure does not stop the run.
            try
            {
                tracker.checkCanceled();

                if(tracker.copyFiles)
                    tracker.status = "Copying file";
                else
                    tracker.status = "Calculating Stats";

                // get file info
                FileSystem.WIN32_FIND_DATA info = file != null ? file.data : FileSystem.WIN32_FIND_DATA.Empty;
                // Find data passed in by the walk is used as it is; otherwise the path is looked
                // up, and a failed lookup leads to the not-found log below.
                if (file != null
                    || FileSystem.WIN32_FIND_DATA.TryGetData(sourceFileName, ref info))
                {
                    // Only the first visit of a full path counts it as found; a second visit
                    // returns quietly, so a file listed twice or reached through two sources is
                    // copied once.
                    if (tracker.TryAdd(info.FullName))
                    {
                        Interlocked.Increment(ref tracker.filesFoundCount);
                        Interlocked.Add(ref tracker.filesFoundSize, info.size);
                    }
                    else
                        return;

                    DateTime ctime = info.CreationTime;
                    DateTime mtime = info.LastWriteTime;
                    DateTime atime = info.LastAccessTime;

                    // The dialog patterns are checked here as well as in the walk, because files
                    // listed directly or through a list file never pass through the walk.
                    if (!tracker.md5Matching && !tracker.checkPatterns(tracker.patterns, info.FullName, 0))
                    {
                        // The file is already recorded and counted as found above.
                        tracker.TryAdd(file ?? new FileSystem.Win32FindData(info), Copier.operationTracker.filters.pattern, true, true);
                        return;
                    }

                    // Check if fails date filter
                    if (useDateFilter && (ctime < startDate || ctime > endDate)
                        && (mtime < startDate || mtime > endDate))
                    {
                        // A file is excluded only when both its creation time and its last write
                        // time fall outside the range; a file created before the start but
                        // modified inside the range passes.
                        Interlocked.Increment(ref tracker.excludedByDateFilter);
                        Interlocked.Add(ref tracker.excludedByDateFilterSize, info.size);
                    }
                    else if (tracker.checkExtensions(info.Name))
                    {
                        // Checked again by name, because directly listed files reach this point
                        // without the walk's extension check.
                        Interlocked.Increment(ref tracker.excludedByExtensionExclusionFilter);
                        Interlocked.Add(ref tracker.excludedByExtensionExclusionFilterSize, info.size);
                    }
                    else
                    {
                        // Without MD5 matching every file passes the hash check. With it, a file
                        // passes only when its digest is in the loaded list, so a hashing error
                        // leaves it false and the file is excluded.
                        bool hashCheckPassed = !tracker.md5Matching;
                        bool copySuccess = false;
                        try
                        {
                            byte[] md5;
                            // Returns an empty dictionary when no hash is selected, in which case
                            // threadSafeWriteFileHashes writes nothing.
                            Dictionary<string, string> hashes = generateFileHashes(sourceFileName, tracker, out md5);

                            if(tracker.md5SourceList != null && tracker.md5SourceList.Count > 0)
                                hashCheckPassed |= tracker.md5SourceList.ContainsKey(md5);

                            if(hashCheckPassed)
                                tracker.threadSafeWriteFileHashes(sourceFileName, hashes);
                        }
                        catch (Exception e)
                        {
                            tracker.threadSafeLogLine("Error Hash => " + sourceFileName + " Details: " + e.Message);
                        }

                        // Files whose digest is not in the list are counted in the
                        // extension-exclusion counters, since there is no separate hash counter.
                        if (!hashCheckPassed)
                        {
                              Interlocked.Increment(ref tracker.excludedByExtensionExclusionFilter);
                              Interlocked.Add(ref tracker.excludedByExtensionExclusionFilterSize, info.size);
                        }
                        else
                        {
                            // get filename from source filename
                            string fileName = FileSystem.Path.GetFileName(sourceFileName);

                            // get directory from source file name + target path
                            string directory = FileSystem.Path.GetDirectoryName(sourceFileName);

                            // modify directory to not have root
                            if (!tracker.createRootFolder && tracker.copyFiles)
                                directory = directory.Substring(FileSystem.Path.GetRootLength(directory)).TrimStart(new char[] { '\\', ':' });
                            else
                            {
                                // The root part of the source directory is kept as a folder name
                                // with characters invalid in a file name and backslashes removed,
                                // and the rest of the path is appended under it, so sources from
                                // different roots stay apart under the target.
                                string root = directory.Substring(0, FileSystem.Path.GetRootLength(directory));
                                string filteredRoot = filterInvalidPathChars(root);

                                directory = FileSystem.Path.Combine(filteredRoot, directory.Substring(root.Length).TrimStart(new char[] { '\\', ':' })).TrimStart(new char[] { '\\', ':' });

                            }

                            // Drops the first N folder names; for example "C\\data\\sub\\x" with a
                            // level of 2 becomes "sub\\x", and Math.Min keeps a level larger than
                            // the depth from indexing past the end.
                            if(tracker.folderLevelToExcludeFromReplication > 0)
                            {
                                string[] folders = directory.Split(new char[] { '\\' }, StringSplitOptions.RemoveEmptyEntries);

                                int folderLevelToExcludeFromReplication = Math.Min(tracker.folderLevelToExcludeFromReplication, folders.Length);

                                directory = (directory.StartsWith("\\\\") ? "\\\\" : "") + String.Join("\\", folders, 
                                   folderLevelToExcludeFromReplication, folders.Length - folderLevelToExcludeFromReplication);
                            }
                            // newName replaces both the folder built above and the file name, so
                            // an explicit rename ignores createRootFolder and the folder-level
                            // setting.
                            directory =  FileSystem.Path.Combine(targetPath, directory);
                            if (newName != null)
                            {
                                directory = FileSystem.Path.GetDirectoryName(newName);
                                fileName = FileSystem.Path.GetFileName(newName);
                            }
                            
                            FileSystem.WIN32_FIND_DATA targetData = FileSystem.WIN32_FIND_DATA.Empty;

                            // When the target folder is missing, each ancestor is tried in turn at
                            // every separator, skipping rooted prefixes of up to three characters
                            // such as a bare drive. For "D:\\out\\C\\data" it tries "D:\\out" and
                            // "D:\\out\\C", then the full path after the loop. Errors from the
                            // ancestors are discarded; only a failure on the final folder is
                            // logged, and it skips this file.
                            if (tracker.copyFiles && !FileSystem.WIN32_FIND_DATA.TryGetData(directory, ref targetData))
                            {
                                Exception e = null;

                                string recursivePath = "";
                                foreach (var ch in directory)
                                {
                                    if (ch == '\\' || ch == '/')
                                    {
                                        if(!FileSystem.Path.IsPathRooted(recursivePath) || recursivePath.Length > 3)
                                            FileSystem.TryCreateDirectory(recursivePath, ref e);
                                    }
                                    recursivePath += ch;
                                       
                                }
                                    
                                e = null;
                                FileSystem.TryCreateDirectory(directory, ref e);

                                if (e != null)
                                {
                                    tracker.threadSafeLogLine("Error Dir => " + directory + " Details: " + e.ToString());
                                    return;
                                }
                            }

                            if(tracker.copyFiles)
                            {
                                try
                                {
                                    // get target file name
                                    string targetFileName = directory + "\\" + fileName;

                                    Exception error = null;

                                    // Each retry builds the name again from the original file
                                    // name, so suffixes do not stack: "report.doc" becomes
                                    // "report_1.doc", then "report_2.doc".
                                    int renameCounter = 0;
                                    do
                                    {
                                        error = null;

                                        try
                                        {
                                            if(renameCounter != 0)
                                            {
                                                targetFileName = FileSystem.Path.GetDirectoryName(targetFileName) + "\\" 
                                                         + Path.GetFileNameWithoutExtension(fileName) 
                                                         + "_" + renameCounter + Path.GetExtension(fileName);
                                            }

                                            // The GCHandle lets the static callback get the
                                            // tracker back from an IntPtr; it is freed as soon as
                                            // the call returns, so it lives only for the duration
                                            // of the copy. The cancel field goes by ref, so the
                                            // copy sees the tracker's cancel flag directly.
                                            GCHandle trackerHandle = GCHandle.Alloc(tracker);
                                            copySuccess = CopyFileExW(FileSystem.Path.toLongPath(info.FullName), FileSystem.Path.toLongPath(targetFileName), copyFileExWCallback, GCHandle.ToIntPtr(trackerHandle), ref tracker._cancel, COPY_FILE_FAIL_IF_EXISTS);
                                            trackerHandle.Free();

                                            // The parameterless Win32Exception takes the last
                                            // Win32 error, which SetLastError = true on the import
                                            // keeps available here.
                                            if (!copySuccess)
                                                throw new Win32Exception();
                                        }
                                        catch (Exception e)
                                        {
                                            renameCounter++;
                                            // Existing-file errors are recognized by their error code
                                            // (ERROR_FILE_EXISTS, ERROR_ALREADY_EXISTS). With
                                            // generateNewName the copy retries as name_1.ext,
                                            // name_2.ext and so on; without it, the loop ends and
                                            // the failed copy is rethrown below.
                                            if (e is Win32Exception win32 && (win32.NativeErrorCode == 80 || win32.NativeErrorCode == 183))
                                                error = e;
                                            else
                                                throw;
                                        }
                                    } while(tracker.generateNewName && error != null);

                                    // Without generateNewName the loop stops after the first
                                    // existing-file error, which is rethrown here and logged as a
                                    // copy error below.
                                    if (error != null)
                                        throw error;

                                    // The bytes counted are the size of the copy read back from
                                    // the target, not the source size.
                                    FileSystem.WIN32_FIND_DATA t = new FileSystem.WIN32_FIND_DATA(targetFileName);

                                    Interlocked.Increment(ref tracker.filesCopied);
                                    Interlocked.Add(ref tracker.bytesCopied, t.size);

                                    // The copy's attributes are set to Normal, and when
                                    // restoreTargetDates is on it gets the creation, write and
                                    // access times read from the source before copying.
                                    t.Attributes = FileSystem.FileAttributes.Normal;

                                    if (tracker.restoreTargetDates)
                                    {
                                        t.SetFileTimes(ctime, mtime, atime);
                                    }

                                    tracker.checkCanceled();

                                }
                                catch (Exception e)
                                {
                                    tracker.threadSafeLogLine("Error Copy => " + sourceFileName + " Details: " + e.Message);
                                }
                            }

                            // copySuccess reflects only the CopyFileExW result, so a failure after
                            // the copy itself, such as setting times, still lets the source be
                            // deleted.
                            if (tracker.deleteSourceFiles && copySuccess)
                            {
                                try
                                {
                                    info.Delete();
                                }
                                catch (Exception e)
                                {
                                    tracker.threadSafeLogLine("Error Delete => " + sourceFileName + " Details: " + e.Message);
                                }
                            }

                            // In statistics mode every file that passes all filters counts as
                            // copied, with its source size.
                            if (!tracker.copyFiles)
                            {
                                Interlocked.Increment(ref tracker.filesCopied);
                                Interlocked.Add(ref tracker.bytesCopied, info.size);
                            }
                        }

                    }
                    
                }
                else
                {
                    // Reached when the path was neither passed in as find data nor found by the
                    // lookup.
                    tracker.threadSafeLogLine("Source File Not Found: " + sourceFileName);
                }
            }
            catch (Exception ex)
            {
                tracker.threadSafeLogLine("Error CopyFile => " + sourceFileName + " Details: " + ex.Message);
            }
        }

        /// <summary>
        /// Keeps each character that is neither in the invalid file name set nor a backslash; for
        /// example "a?b\\c" becomes "abc".
        /// </summary>
        private static string filterInvalidPathChars(string path)
        {
            StringBuilder sb = new StringBuilder();

            char[] invalch = FileSystem.Path.GetInvalidFileNameChars();

            for (int i = 0; i < path.Length; i++)
            {
                if (Array.IndexOf(invalch, path[i]) == -1 && path[i] != '\\')
                {
                    sb.Append(path[i]);
                }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Walks one folder and its subfolders. pathAndSearchPatterns[0] is the folder and the rest
        /// are the line's own patterns, which are passed down unchanged. currentFilter serves only
        /// to name the item in the error log.
        /// </summary>
        private static void copyFiles(FileSystem.Win32FindData source,  string[] pathAndSearchPatterns, string targetPath, bool useDateFilter, DateTime startDate, DateTime endDate, operationTracker tracker)
        {
            tracker.status = "Searching for files to copy";

            // Find list of all files to be copied 

            string currentFilter = null;
            if (pathAndSearchPatterns == null || pathAndSearchPatterns.Length == 0)
                return;

            currentFilter = pathAndSearchPatterns[0].Trim(new char[] { ' '});
            if(currentFilter.StartsWith("\"") && currentFilter.EndsWith("\""))
                currentFilter = currentFilter.Trim(new char[] { '"' } );

            try
            {
                // enumerates all items of the folder
                foreach (FileSystem.WIN32_FIND_DATA enumdata in FileSystem.enumerateItems( pathAndSearchPatterns[0].TrimEnd(new char[] { '\\' }) + "\\*"))
                {
                    FileSystem.Win32FindData data = new FileSystem.Win32FindData(enumdata);
                    
                    tracker.status = "Searching for files to copy";

                    tracker.checkCanceled();

                    currentFilter = enumdata.FullName;

                    // Subfolders other than "." and ".." are walked once each, thanks to TryAdd,
                    // with a copy of the pattern array whose index 0 is the subfolder.
                    if ((enumdata.attributes & FileSystem.FileAttributes.Directory) == FileSystem.FileAttributes.Directory)
                    {
                        // found a directory

                        if (enumdata.Name == "." || enumdata.Name == "..")
                        {
                            // recursion check
                            continue;
                        }

                        if (tracker.TryAdd(enumdata.FullName))
                        {// is a directory
                            string[] newPathAndSearchPatterns = new string[pathAndSearchPatterns.Length];
                            newPathAndSearchPatterns[0] = enumdata.FullName;
                            Array.Copy(pathAndSearchPatterns, 1, newPathAndSearchPatterns, 1, pathAndSearchPatterns.Length -1);

                            copyFiles(new FileSystem.Win32FindData(enumdata), newPathAndSearchPatterns, targetPath, useDateFilter, startDate, endDate, tracker);
                        }
                    }
                    else if(tracker.checkExtensions(enumdata.Name))
                    {
                        // Extension-excluded files are recorded and counted as found and excluded
                        // here, so a later visit of the same path is skipped.
                        tracker.TryAdd(data, operationTracker.filters.extension);
                    }
                    else if(!tracker.md5Matching && ((pathAndSearchPatterns.Length > 1 && !tracker.checkPatterns(pathAndSearchPatterns, enumdata.FullName)) || !tracker.checkPatterns(tracker.patterns, enumdata.FullName, 0)))
                    {
                        // currentFilter does not match searchPattern, skip
                        tracker.TryAdd(data, operationTracker.filters.pattern);
                    }
                    else
                    {
                        // Reached only when the file matches the line's own patterns, if it has
                        // any, and the dialog patterns, or when MD5 matching skips both checks;
                        // other files were recorded as pattern exclusions above.
                        queueCopyFile(new FileSystem.Win32FindData(enumdata), enumdata.FullName, targetPath, useDateFilter, startDate, endDate, tracker);
                    }
                }
            }
            catch (Exception e2)
            {
                // An error while enumerating ends the walk of this folder, including the
                // subfolders not yet reached; items already queued still run.
                tracker.threadSafeLogLine("Error Dir => " + currentFilter + " Details: " + e2.ToString());
            }
            
        }

        /// <summary>
        /// Wildcard match of a whole path against a pattern.
        /// </summary>
        /// <param name="values">path to test</param>
        /// <param name="pattern">wildcard filter</param>
        /// <returns>Is a filename expected for copy</returns>
        private static Boolean Like(String values, String pattern)
        {
            // Turn the pattern into regex pattern
            String regexPattern = "^" + Regex.Escape(pattern)
                // Add asterisk wildcard support
                .Replace(@"\*", ".*")
                // Add question mark wildcard support
                .Replace(@"\?", ".") + "$";

            // Case-insensitive regex matching
            return Regex.Match(values, regexPattern, RegexOptions.IgnoreCase).Success;
        }

        /// <summary>
        /// Reads the file once in 4096-byte blocks and feeds each block to every selected hasher,
        /// checking for cancellation after each block. Results use the keys "MD5" and "SHA1".
        /// md5bytes is set only when MD5 was computed, and the file is not opened at all when no
        /// hash is selected. The hashed counters change only after the whole file has been read.
        /// </summary>
        public static Dictionary<string, string> generateFileHashes(string path, operationTracker tracker, out byte[] md5bytes)
        {
            Dictionary<string, string> result = new Dictionary<string, string>();

            HashAlgorithm md5hasher = null;
            HashAlgorithm sha1hasher = null;

            md5bytes = null;

            if (tracker.md5Matching || tracker.md5)
                md5hasher = MD5.Create();
            if(tracker.sha1)
                sha1hasher = SHA1.Create();
            

            if(tracker.md5Matching || tracker.md5 || tracker.sha1)
            {
                try
                {
                        using (FileStream fs = new FileStream(path, FileMode.Open, FileAccess.Read))
                        {
                            byte[] buf = new byte[4096];
                            int count;
                            while ((count = fs.Read(buf, 0, buf.Length)) > 0)
                            {
                                if(md5hasher != null)
                                    md5hasher.TransformBlock(buf, 0, count, null, 0);

                                if(sha1hasher != null)
                                    sha1hasher.TransformBlock(buf, 0, count, null, 0);

                                tracker.checkCanceled();
                            }
                            if(md5hasher != null)
                            {
                                // A zero-length final block completes the digest; buf is passed
                                // only because a non-null array is needed.
                                md5hasher.TransformFinalBlock(buf, 0, 0);

                                md5bytes = md5hasher.Hash;
                                result.Add("MD5", formatHash(md5hasher.Hash));   
                            }
                            if(sha1hasher != null)
                            {
                                sha1hasher.TransformFinalBlock(buf, 0, 0);
                                result.Add("SHA1", formatHash(sha1hasher.Hash));
                            }

                            Interlocked.Increment(ref tracker.filesHashedCount);
                            Interlocked.Add(ref tracker.filesHashedSize, fs.Length);

                            fs.Close();
                    }
                }
                finally
                {
                    if(md5hasher != null)
                        md5hasher.Dispose();

                    if(sha1hasher != null)
                        sha1hasher.Dispose();
                }

            }


            return result;
        }

        /// <summary>
        /// Lowercase hex with two digits per byte, so bytes 0x0A and 0xFF give "0aff".
        /// </summary>
        private static string formatHash(byte[] hash)
        {
            string hs = "";

            foreach (byte b in hash)
            {
                hs += b.ToString("x2");
            }
            return hs;
        }
        
        /// <summary>
        /// Called by CopyFileExW during the copy; it gets the tracker back from the GCHandle on
        /// each call and answers PROGRESS_CANCEL once the tracker is cancelled, ignoring the sizes
        /// and the reason.
        /// </summary>
        private static uint copyFileExWCallback(
            long TotalFileSize,
            long TotalBytesTransferred,
            long StreamSize,
            long StreamBytesTransferred,
            uint dwStreamNumber,
            uint dwCallbackReason,
            IntPtr hSourceFile,
            IntPtr hDestinationFile,
            IntPtr tracker
        )
        {
            if (((operationTracker)GCHandle.FromIntPtr(tracker).Target).cancel)
                return PROGRESS_CANCEL; //cancel

            return PROGRESS_CONTINUE;
        }
    }
}
