/*
 * Lets the user keep a list of file-name search patterns in a dialog, stored one per line in a
 * text file at joinPaths(folder, name). When the form is shown, it reads that file into
 * SearchPatterns and lists each non-blank entry as checked. Pressing Enter or the + button adds
 * the text box entry. The OK button and closing both offer to add an entry left in the text box;
 * save() then copies only the checked items back into SearchPatterns and writes them out. The
 * static loadSettings and saveSettings read or write the same file without opening the form.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.IO;

namespace CopyFiles
{
    public class ExtensionsForm : Form
    {
        private CheckedListBox patternsCheckedListBox;
        private Button okButton;
        private TextBox patternTextBox;
        private Button addButton;
        private Label label1;
        /// <summary>
        /// Holds what was last loaded or saved; after save() it contains only the checked items, in
        /// list order.
        /// </summary>
        public List<string> SearchPatterns = new List<string>();
        
        public static string name = "search_patterns.txt";
        /// <summary>
        /// Empty by default, in which case joinPaths gives just the file name, so the file is
        /// looked up relative to the current directory.
        /// </summary>
        public static string folder = "";

        private System.ComponentModel.IContainer components = null;

        public ExtensionsForm()
        {
            InitializeComponent();
        }

        public static string joinPaths(string part1, string part2)
        {
            if (part1 == null) return part2;
            if (part2 == null) return part1;
            // Trailing backslashes on part1 are cut and one is put back, so "C:\data\\" with
            // "a.txt" gives "C:\data\a.txt"; a part1 made only of backslashes gives part2 alone.
            return (string.IsNullOrEmpty(part1.TrimEnd('\\')) ? "" : part1.TrimEnd('\\') + '\\') + part2;
        }

        private void okButton_Click(object sender, EventArgs e)
        {
            saveCheck();
            save();
        }

        private void save()
        {
            SearchPatterns.Clear();
            foreach (object item in patternsCheckedListBox.CheckedItems)
                SearchPatterns.Add((string)item);
            saveSettings(joinPaths(folder, name));
            // Setting OK on a modally shown form closes it, which raises FormClosing next.
            DialogResult = DialogResult.OK;
        }

        /// <summary>
        /// Lines are trimmed and blank ones skipped; a null list is created through the ref, and an
        /// existing list is emptied only when the file exists.
        /// </summary>
        public static void loadSettings(string path, ref List<string> SearchPatterns)
        {
            if (File.Exists(path))
            {
                if (SearchPatterns == null) SearchPatterns = new List<string>();
                else SearchPatterns.Clear();

                using (var sr = new StreamReader(path))
                {
                    while (!sr.EndOfStream)
                    {
                        string pattern = sr.ReadLine().Trim();
                        if (!String.IsNullOrEmpty(pattern))
                        {
                            SearchPatterns.Add(pattern);
                            // Reading stops after the first kept line when that line is exactly 32
                            // characters, has no '|' and names no existing file, so the list then
                            // holds that single entry.
                            if (SearchPatterns.Count == 1 && !pattern.Contains("|") && !File.Exists(pattern) && pattern.Length == 32)
                                return;
                        }
                    }
                }
            }
        }

        private void loadSettings(string path)
        {
            if (File.Exists(path))
            {
                SearchPatterns.Clear();
                // Lines go into SearchPatterns untrimmed, blanks included, while the list box gets
                // only the trimmed, non-blank form of each.
                SearchPatterns.AddRange(File.ReadAllLines(path));

                foreach (string pattern in SearchPatterns)
                {
                    addSearchPattern(pattern);
                }
            }
        }

        private void saveSettings(string path)
        {
            saveSettings(path, SearchPatterns.ToArray());
        }

        public static void saveSettings(string path, string[] patterns)
        {
            File.WriteAllLines(path, patterns);
        }

        private void ExtensionsForm_Shown(object sender, EventArgs e)
        {
            // The path is built when the form is shown, so a folder set before showing is the one
            // used.
            loadSettings(joinPaths(folder, name));
            DialogResult = DialogResult.None;
        }

        private void ExtensionsForm_Load(object sender, EventArgs e)
        {

        }

        private void addButton_Click(object sender, EventArgs e)
        {
            addSearchPattern();
        }

        private void addSearchPattern()
        {
            addSearchPattern(patternTextBox.Text);
        }
        
        private void addSearchPattern(string pattern)
        {
            pattern = pattern.Trim();
            if (!String.IsNullOrEmpty(pattern))
            {
                patternsCheckedListBox.SetItemChecked(patternsCheckedListBox.Items.Add(pattern), true);                
            }
            // The box is cleared even when the entry was blank and nothing was added.
            patternTextBox.Text = "";
        }

        private void patternTextBox_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (e.KeyChar == 13)
            {
                addSearchPattern();
                // Clearing the character stops the Enter key from reaching the text box.
                e.KeyChar = (char)0;
                e.Handled = true;
            }
        }

        private void patternsCheckedListBox_SelectedIndexChanged(object sender, EventArgs e)
        {

        }

        private void patternTextBox_TextChanged(object sender, EventArgs e)
        {

        }

        private void ExtensionsForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (saveCheck())
            {
                save();
            }
        }

        private bool saveCheck()
        {
            // Only checked items are searched, so an entry already in the list but unchecked still
            // prompts.
            if (!String.IsNullOrEmpty(patternTextBox.Text) && !patternsCheckedListBox.CheckedItems.Contains(patternTextBox.Text))
            {
                if (MessageBox.Show("Your last entry does not appear to have been added to the list, would you like to add it now?", "Warning", MessageBoxButtons.YesNo) == DialogResult.Yes)
                {
                    addSearchPattern();
                    // True only when the user agreed and the entry was added; a No, or no pending
                    // entry, gives false.
                    return true;
                }
            }
            return false;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.patternsCheckedListBox = new System.Windows.Forms.CheckedListBox();
            this.okButton = new System.Windows.Forms.Button();
            this.patternTextBox = new System.Windows.Forms.TextBox();
            this.addButton = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // patternsCheckedListBox
            // 
            this.patternsCheckedListBox.CheckOnClick = true;
            this.patternsCheckedListBox.FormattingEnabled = true;
            this.patternsCheckedListBox.IntegralHeight = false;
            this.patternsCheckedListBox.Location = new System.Drawing.Point(12, 12);
            this.patternsCheckedListBox.Name = "patternsCheckedListBox";
            this.patternsCheckedListBox.Size = new System.Drawing.Size(260, 209);
            this.patternsCheckedListBox.TabIndex = 0;
            this.patternsCheckedListBox.SelectedIndexChanged += new System.EventHandler(this.patternsCheckedListBox_SelectedIndexChanged);
            // 
            // okButton
            // 
            this.okButton.Location = new System.Drawing.Point(105, 270);
            this.okButton.Name = "okButton";
            this.okButton.Size = new System.Drawing.Size(75, 23);
            this.okButton.TabIndex = 1;
            this.okButton.Text = "OK";
            this.okButton.UseVisualStyleBackColor = true;
            this.okButton.Click += new System.EventHandler(this.okButton_Click);
            // 
            // patternTextBox
            // 
            this.patternTextBox.Location = new System.Drawing.Point(12, 227);
            this.patternTextBox.Name = "patternTextBox";
            this.patternTextBox.Size = new System.Drawing.Size(227, 20);
            this.patternTextBox.TabIndex = 2;
            this.patternTextBox.TextChanged += new System.EventHandler(this.patternTextBox_TextChanged);
            this.patternTextBox.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.patternTextBox_KeyPress);
            // 
            // addButton
            // 
            this.addButton.Location = new System.Drawing.Point(245, 225);
            this.addButton.Name = "addButton";
            this.addButton.Size = new System.Drawing.Size(27, 23);
            this.addButton.TabIndex = 3;
            this.addButton.Text = "+";
            this.addButton.UseVisualStyleBackColor = true;
            this.addButton.Click += new System.EventHandler(this.addButton_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(9, 250);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(138, 13);
            this.label1.TabIndex = 4;
            this.label1.Text = "* and ? wildcards supported";
            // 
            // ExtensionsForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(284, 305);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.addButton);
            this.Controls.Add(this.patternTextBox);
            this.Controls.Add(this.okButton);
            this.Controls.Add(this.patternsCheckedListBox);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.Name = "ExtensionsForm";
            this.ShowIcon = false;
            this.Text = "Search Patterns";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.ExtensionsForm_FormClosing);
            this.Load += new System.EventHandler(this.ExtensionsForm_Load);
            this.Shown += new System.EventHandler(this.ExtensionsForm_Shown);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        
    }
}
