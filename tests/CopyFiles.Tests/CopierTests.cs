/*
 * Calls the copier's pieces in-process: the operationTracker counters and filters, the WorkSet
 * wait, the MD5 list loader and the Helper hex and search routines. Folders and file dates come
 * from Gui.Write and Gui.NewFolder, and full runs go through Gui.Copy. ExtensionsForm.folder is
 * static, so any test that relies on search_patterns.txt sets it first.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using CopyFiles;
using Xunit;

namespace CopyFiles.Tests
{
    public class CopierTests
    {
        [Fact]
        public void CountOnlyRunCountsFoundAndExcludedFilesWithoutCopying()
        {
            string source = Gui.NewFolder(), target = Gui.NewFolder();
            DateTime inRange = new DateTime(2001, 6, 1), outOfRange = new DateTime(2010, 6, 1);
            // Worked counts: 4 files in all. b.txt (2 bytes, 2010) falls outside the 2001 range,
            // giving 1 date exclusion of 2 bytes. c.tmp matches *.tmp but has the excluded
            // extension, and d.doc matches no pattern; both count under
            // excludedByExtensionExclusionFilter. That leaves a.txt, counted as 1 file of 5 bytes.
            Gui.Write(source, "a.txt", "12345", inRange);
            Gui.Write(source, "sub/b.txt", "12", outOfRange);
            Gui.Write(source, "c.tmp", "1", inRange);
            Gui.Write(source, "d.doc", "1", inRange);
            ExtensionsForm.folder = Gui.NewFolder();
            File.WriteAllLines(Path.Combine(ExtensionsForm.folder, "search_patterns.txt"), new[] { "*.txt", "*.tmp" });

            // With copyFiles false, files are only counted, so the target folder must stay empty.
            Copier.operationTracker tracker = new Copier.operationTracker
            {
                sourcePaths = new[] { source },
                targetPath = target,
                copyFiles = false,
                useDateFilter = true,
                startDate = new DateTime(2001, 1, 1),
                endDate = new DateTime(2001, 12, 31),
                combinedExcludeFileExtension = ".tmp",
            };
            Gui.Copy(tracker);

            Assert.False(tracker.cancel);
            Assert.Equal(new[] { "*.txt", "*.tmp" }, tracker.patterns);
            Assert.Equal(4, tracker.filesFoundCount);
            Assert.Equal(1, tracker.excludedByDateFilter);
            Assert.Equal(2, tracker.excludedByDateFilterSize);
            Assert.Equal(2, tracker.excludedByExtensionExclusionFilter);
            Assert.Equal(1, tracker.filesCopied);
            Assert.Equal(5, tracker.bytesCopied);
            Assert.Empty(Directory.GetFileSystemEntries(target));
        }

        [Fact]
        public void PatternAndExtensionChecks()
        {
            Copier.operationTracker tracker = new Copier.operationTracker();

            // The first entry of a list line is its folder: with no pattern after it, all pass.
            Assert.True(tracker.checkPatterns(new[] { "C:\\data" }, "C:\\data\\x.bin"));
            Assert.False(tracker.checkPatterns(new[] { "C:\\data", "*.txt" }, "C:\\data\\x.bin"));
            // With 0 as the third argument the whole array is patterns, and an empty array lets
            // every path through.
            Assert.True(tracker.checkPatterns(new string[0], "x.bin", 0));
            // Only one pattern has to match; "*rep?rt*" matches report1, and its stars also cover
            // the surrounding spaces.
            Assert.True(tracker.checkPatterns(new[] { "*.TXT", "*rep?rt*" }, " C:\\report1.bin ", 0));
            // The pattern must match the whole path.
            Assert.False(tracker.checkPatterns(new[] { "*.txt" }, "C:\\a.txt.bak", 0));
            // An empty pattern does not let everything through.
            Assert.False(tracker.checkPatterns(new[] { "*.txt", "" }, "x.bin", 0));

            // The setter splits on runs of spaces and drops empty entries; the getter joins the
            // entries again with single spaces.
            tracker.combinedExcludeFileExtension = "  .tmp   .Log ";
            Assert.Equal(new[] { ".tmp", ".Log" }, tracker.excludeFileExtensions);
            Assert.Equal(".tmp .Log", tracker.combinedExcludeFileExtension);
            // The extension is compared ignoring case, and only the last extension counts:
            // "a.tmp.txt" is not excluded.
            Assert.True(tracker.checkExtensions("a.LOG"));
            Assert.False(tracker.checkExtensions("a.tmp.txt"));
        }

        [Fact]
        public void WorkSetWaitsForAnItemAddedAsTheLastOneFinishes()
        {
            WorkSet workset = new WorkSet();
            // The test runs 50000 times to catch a race in which Wait returns while the second
            // item, queued as the first one finishes, is still pending.
            for (int i = 0; i < 50000; i++)
            {
                bool done = false;
                workset.AddWorkItem(state => { });
                workset.AddWorkItem(state => { done = true; });
                workset.Wait();
                // The callback sets done on a worker thread, so Volatile.Read makes sure this
                // thread sees the write.
                Assert.True(Volatile.Read(ref done), "Wait returned before the work was done, at run " + i);
            }
        }

        [Fact]
        public void LoadMD5ListKeepsValidHashesOnce()
        {
            string list = Path.Combine(Gui.NewFolder(), "list.txt");
            // The lines are a padded upper-case hash, an empty line, non-hex text, an odd-length
            // string and the same hash in lower case. Only one entry may remain, so the loader
            // trims the lines, ignores case and drops duplicates.
            File.WriteAllLines(list, new[] { " 0123456789ABCDEF0123456789abcdef ", "", "not hex", "abc", "0123456789abcdef0123456789abcdef" });
            Copier.operationTracker tracker = new Copier.operationTracker { md5SourcePath = list };

            tracker.loadMD5List();
            Assert.Single(tracker.md5SourceList);
            // The lookup uses a new array, so it passes only if the dictionary compares keys by
            // their bytes.
            Assert.True(tracker.md5SourceList.ContainsKey(Helper.ConvertHexStringToByteArray("0123456789abcdef0123456789abcdef")));

            tracker.md5SourcePath = list + ".missing";
            // A missing list file throws, and the list from the earlier load must not survive.
            Assert.Throws<ArgumentException>(() => tracker.loadMD5List());
            Assert.Empty(tracker.md5SourceList);
        }

        [Fact]
        public void HelperSearchesSortedRecordsAndConvertsHex()
        {
            // Hex digits are read in either case. An odd length throws ArgumentException, and a
            // non-hex digit throws FormatException.
            Assert.Equal(new byte[] { 0x01, 0xAB, 0xff }, Helper.ConvertHexStringToByteArray("01abFF"));
            Assert.Empty(Helper.ConvertHexStringToByteArray(""));
            Assert.Throws<ArgumentException>(() => Helper.ConvertHexStringToByteArray("abc"));
            Assert.Throws<FormatException>(() => Helper.ConvertHexStringToByteArray("zz"));

            // The records have a fixed 2 bytes each and are sorted by unsigned byte value; the
            // stream is their 8 bytes joined together. BinarySearch gives the index of the record
            // or -1.
            byte[][] records = { new byte[] { 0, 1 }, new byte[] { 0, 200 }, new byte[] { 7, 0 }, new byte[] { 200, 1 } };
            using (MemoryStream stream = new MemoryStream(records.SelectMany(r => r).ToArray()))
            {
                for (int i = 0; i < records.Length; i++)
                    Assert.Equal(i, Helper.BinarySearch(stream, records[i]));
                // {7,1} falls between two records and {255,255} lies past the last one; both give
                // -1.
                Assert.Equal(-1, Helper.BinarySearch(stream, new byte[] { 7, 1 }));
                Assert.Equal(-1, Helper.BinarySearch(stream, new byte[] { 255, 255 }));
            }
        }
    }
}
