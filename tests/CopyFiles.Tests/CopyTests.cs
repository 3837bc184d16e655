/*
 * Runs whole copies through Copier.copyFiles over real temporary folders, then checks the copied
 * files, the tracker's counters and the logs written into the target. The constructor makes fresh
 * source and target folders and writes a.txt and sub/b.txt with a fixed write time. It also points
 * ExtensionsForm.folder at an empty folder. Each test builds its tracker with Tracker, changes the
 * options it needs and runs it through Gui.Copy. It then locates the results with Copied, which
 * gives the place each file should land under the target, inside the folders of its full source
 * path.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Windows.Forms;
using CopyFiles;
using Xunit;

namespace CopyFiles.Tests
{
    /// <summary>
    /// Copies through Copier.copyFiles as the window calls it, files and all.
    /// </summary>
    public class CopyTests
    {
        readonly string source = Gui.NewFolder(), target = Gui.NewFolder();
        /// <summary>
        /// A fixed write time lets the tests check that the copies keep the source's dates.
        /// </summary>
        readonly DateTime written = new DateTime(2001, 6, 1, 12, 0, 0);

        public CopyTests()
        {
            // The folder is static and CopierTests fills it with search_patterns.txt, so each test
            // here points it at an empty folder of its own.
            ExtensionsForm.folder = Gui.NewFolder();
            Write("a.txt", "alpha");
            Write("sub/b.txt", "beta");
        }

        void Write(string name, string text)
        {
            Gui.Write(source, name, text, written);
        }

        /// <summary>
        /// Where a source file lands: under the target, inside the folders of its full path.
        /// </summary>
        string Copied(string name)
        {
            // The leading '/' is trimmed because System.IO.Path.Combine drops everything before a
            // rooted argument. For example, source /tmp/s and target /tmp/t give
            // /tmp/t/tmp/s/a.txt.
            return Path.Combine(target, source.TrimStart('/'), name);
        }

        Copier.operationTracker Tracker(params string[] sources)
        {
            return new Copier.operationTracker
            {
                sourcePaths = sources.Length == 0 ? new[] { source } : sources,
                targetPath = target,
                combinedExcludeFileExtension = "",
            };
        }

        static string Md5(string text)
        {
            using (MD5 md5 = MD5.Create())
                return string.Concat(md5.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(b => b.ToString("x2")));
        }

        [Fact]
        public void FolderIsCopiedWithItsSubfoldersAndDates()
        {
            Copier.operationTracker tracker = Tracker();
            Gui.Copy(tracker);

            Assert.Equal(2, tracker.filesCopied);
            Assert.Equal("alpha", File.ReadAllText(Copied("a.txt")));
            Assert.Equal("beta", File.ReadAllText(Copied("sub/b.txt")));
            Assert.Equal(written, File.GetLastWriteTime(Copied("sub/b.txt")));
            // A plain copy must leave the source file in place.
            Assert.True(File.Exists(Path.Combine(source, "a.txt")));
        }

        [Fact]
        public void DeleteSourceFilesMoves()
        {
            Copier.operationTracker tracker = Tracker();
            tracker.deleteSourceFiles = true;
            Gui.Copy(tracker);

            Assert.Equal("alpha", File.ReadAllText(Copied("a.txt")));
            // Only files are checked, so empty source folders left behind do not fail the test.
            Assert.Empty(Directory.GetFiles(source, "*", SearchOption.AllDirectories));
        }

        [Fact]
        public void HashesAreLogged()
        {
            Write("h.bin", "alpha");
            // A source path may name a single file instead of a folder.
            Copier.operationTracker tracker = Tracker(Path.Combine(source, "h.bin"));
            tracker.md5 = true;
            tracker.sha1 = true;
            Gui.Copy(tracker);

            string[] log = File.ReadAllLines(Path.Combine(target, "Hashes.log"));
            // Hashes.log is quoted CSV: a header naming each enabled hash, then one line per file
            // with its path and lower-case hashes.
            Assert.Equal("\"PATH\",\"MD5\",\"SHA1\"", log[0]);
            Assert.Equal("\"" + Path.Combine(source, "h.bin") + "\",\"" + Md5("alpha") + "\",\"be76331b95dfc399cd776d2fc68021e0db03cc4f\"", log[1]);
            Assert.Equal(2, log.Length);
        }

        [Fact]
        public void SourceListLines()
        {
            Write("docs/c.txt", "gamma");
            Write("docs/d.bin", "delta");
            Write("docs/deep/e.txt", "epsilon");
            Write("docs/deep/f.bin", "phi");
            Write("g.dat", "g");
            Write("n.txt", "nu");
            string list = Path.Combine(Gui.NewFolder(), "list.txt");
            // The list file has four kinds of line: a path in quotes, a folder with "|pattern", a
            // file with ">>name" that is placed at that name under the target, and a path followed
            // by " -> " and a note.
            File.WriteAllLines(list, new[]
            {
                "\"" + Path.Combine(source, "a.txt") + "\"",
                Path.Combine(source, "docs") + "|*.txt",
                Path.Combine(source, "g.dat") + ">>elsewhere",
                Path.Combine(source, "n.txt") + " -> a note",
            });
            Copier.operationTracker tracker = Tracker(list);
            Gui.Copy(tracker);

            Assert.True(File.Exists(Copied("a.txt")));
            Assert.True(File.Exists(Copied("docs/c.txt")));
            Assert.True(File.Exists(Copied("docs/deep/e.txt")));
            Assert.False(File.Exists(Copied("docs/d.bin")));
            Assert.False(File.Exists(Copied("docs/deep/f.bin")));
            Assert.Equal("g", File.ReadAllText(Path.Combine(target, "elsewhere")));
            Assert.Equal("nu", File.ReadAllText(Copied("n.txt")));
            Assert.False(File.Exists(Copied("sub/b.txt")));
            // Five copies are expected: a.txt, c.txt, e.txt, g.dat and n.txt. The .bin files fail
            // the *.txt pattern, and sub/b.txt is named by no line.
            Assert.Equal(5, tracker.filesCopied);
        }

        [Fact]
        public void FolderReplicationBeyondLevelDropsLeadingFolders()
        {
            Copier.operationTracker tracker = Tracker();
            // The level is the number of non-empty components of the source path, for example 2
            // for /tmp/abc. Dropping that many leading folders puts the files directly under the
            // target, with sub kept.
            tracker.folderLevelToExcludeFromReplication = source.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries).Length;
            Gui.Copy(tracker);

            Assert.Equal("alpha", File.ReadAllText(Path.Combine(target, "a.txt")));
            Assert.Equal("beta", File.ReadAllText(Path.Combine(target, "sub", "b.txt")));
        }

        [Fact]
        public void MD5MatchingCopiesOnlyListedFiles()
        {
            string list = Path.Combine(Gui.NewFolder(), "search_patterns.txt");
            File.WriteAllLines(list, new[] { Md5("beta") });
            Copier.operationTracker tracker = Tracker();
            tracker.md5Matching = true;
            tracker.md5SourcePath = list;
            Copier.copyFiles(tracker, Gui.Owner);

            Assert.True(File.Exists(Copied("sub/b.txt")));
            Assert.False(File.Exists(Copied("a.txt")));
            // a.txt, whose hash is not on the list, is counted under the extension-exclusion
            // counter.
            Assert.Equal(1, tracker.excludedByExtensionExclusionFilter);
            // The log holds two lines: the header and the one copied file.
            Assert.Equal(2, File.ReadAllLines(Path.Combine(target, "Hashes.log")).Length);
        }

        [Fact]
        public void FileAtTheTargetIsLeftAndLogged()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Copied("a.txt")));
            File.WriteAllText(Copied("a.txt"), "old");
            Copier.operationTracker tracker = Tracker();
            Gui.Copy(tracker);

            // A file already at the target is not overwritten, and only b.txt counts as copied.
            Assert.Equal("old", File.ReadAllText(Copied("a.txt")));
            Assert.Equal(1, tracker.filesCopied);
            string log = File.ReadAllText(Path.Combine(target, "CopyFile.log"));
            // The error line in CopyFile.log gives the source path with '\' separators.
            Assert.Contains("Error Copy => " + source.Replace('/', '\\') + "\\a.txt", log);
        }

        [Fact]
        public void CancelStopsTheRun()
        {
            Copier.operationTracker tracker = Tracker();
            using (ProgressForm progress = new ProgressForm())
            {
                progress.Show();
                // Pressing Cancel and then updating from the tracker should leave the tracker
                // marked as canceled.
                progress.cancelButton.PerformClick();
                progress.updateFromTracker(tracker);
            }
            Assert.True(tracker.cancel);

            // A canceled tracker makes the run throw with "cancel" in its message, and nothing may
            // reach the target.
            Exception error = Assert.ThrowsAny<Exception>(() => Gui.Copy(tracker));
            Assert.Contains("cancel", error.Message);
            Assert.Empty(Directory.GetFileSystemEntries(target));
        }
    }
}
