/*
 * Drives the program's windows inside the test process, each test on its own temp folder from Gui.
 * The main window is built and shown to check what it loads from search_patterns.txt and how it
 * removes list entries. The Search Patterns dialog is shown modally, with its buttons pressed from
 * its Shown handler.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using CopyFiles;
using Xunit;

namespace CopyFiles.Tests
{
    public class WindowTests
    {
        /// <summary>
        /// Searches child controls at every depth by name and takes the first match, so a missing
        /// name throws IndexOutOfRangeException rather than returning null.
        /// </summary>
        static Control Find(Form form, string name)
        {
            return form.Controls.Find(name, true)[0];
        }

        [Fact]
        public void MainWindowLoadsSearchPatternsFromTheWorkingFolder()
        {
            string folder = Gui.NewFolder();
            Environment.CurrentDirectory = folder;
            // ExtensionsForm.folder is static and the dialog test sets it, so it is reset here;
            // with the working folder moved, the file below is the one the window is expected to
            // load.
            ExtensionsForm.folder = "";

            // The empty line is expected to be dropped, leaving "*.txt *.doc" joined by one space,
            // with MD5 matching off.
            File.WriteAllLines(Path.Combine(folder, "search_patterns.txt"), new[] { "*.txt", "", "*.doc" });
            using (MainForm form = new MainForm())
            {
                form.Show();
                Assert.Equal("*.txt *.doc", Find(form, "includeFilterTextBox").Text);
                Assert.False(((CheckBox)Find(form, "md5MatchingCheckBox")).Checked);
            }

            // With a line like this first one heading the file, the filter becomes .MD5 and both
            // MD5 boxes are checked, and the later *.txt is not shown.
            File.WriteAllLines(Path.Combine(folder, "search_patterns.txt"), new[] { "0123456789abcdef0123456789ABCDEF", "*.txt" });
            using (MainForm form = new MainForm())
            {
                form.Show();
                Assert.Equal(".MD5", Find(form, "includeFilterTextBox").Text);
                Assert.True(((CheckBox)Find(form, "md5MatchingCheckBox")).Checked);
                Assert.True(((CheckBox)Find(form, "md5CheckBox")).Checked);
                // Configure picks the hash list file.
                Assert.True(Find(form, "configureButton").Enabled);
            }
        }

        [Fact]
        public void SelectedSourcesAreRemoved()
        {
            using (MainForm form = new MainForm())
            {
                form.Show();
                ListBox sources = (ListBox)Find(form, "sourcesListBox");
                // Items 0 and 2 are selected, and only "/b" may remain, so removal has to cover
                // every selected item.
                sources.Items.AddRange(new object[] { "/a", "/b", "/c" });
                sources.SetSelected(0, true);
                sources.SetSelected(2, true);
                ((Button)Find(form, "removeSelectedSourcesButton")).PerformClick();
                Assert.Equal(new object[] { "/b" }, sources.Items.Cast<object>());
            }
        }

        [Fact]
        public void SearchPatternsKeepsAndWritesOnlyTheCheckedPatterns()
        {
            string folder = Gui.NewFolder();
            ExtensionsForm.folder = folder;
            File.WriteAllLines(Path.Combine(folder, "search_patterns.txt"), new[] { "*.txt", "*.doc" });

            using (ExtensionsForm form = new ExtensionsForm())
            {
                // ShowDialog blocks until the dialog closes, so the clicks run from Shown on the
                // same thread; the unchecked *.doc is dropped and the added *.xls counts as
                // checked.
                form.Shown += (s, e) =>
                {
                    CheckedListBox list = (CheckedListBox)Find(form, "patternsCheckedListBox");
                    Assert.Equal(2, list.CheckedItems.Count);
                    list.SetItemChecked(1, false);
                    Find(form, "patternTextBox").Text = "*.xls";
                    ((Button)Find(form, "addButton")).PerformClick();
                    ((Button)Find(form, "okButton")).PerformClick();
                };
                Assert.Equal(DialogResult.OK, form.ShowDialog());
                Assert.Equal(new[] { "*.txt", "*.xls" }, form.SearchPatterns);
            }
            // OK also rewrites search_patterns.txt in ExtensionsForm.folder with the same two
            // lines.
            Assert.Equal(new[] { "*.txt", "*.xls" }, File.ReadAllLines(Path.Combine(folder, "search_patterns.txt")));
        }
    }
}
