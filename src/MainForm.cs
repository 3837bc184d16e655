/*
 * Collects source files and folders, a target folder, filters and copy options, then packs them
 * into a Copier.operationTracker and runs Copier.copyFiles on a background delegate. While that
 * runs, the UI thread polls the tracker into a ProgressForm. On load it reads saved inclusion
 * patterns through ExtensionsForm and switches to MD5 matching mode when the first pattern looks
 * like a 32-character hash. The patterns array and md5ListPath are shared state: load, the
 * Configure dialog and the matching checkbox write them, and the copy handler reads them.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.IO;
using System.Collections;
using System.Security.Cryptography;
using CopyFiles;
using static CopyFiles.Helper;

public class MainForm : Form
{
    private IContainer components = null;
    /// <summary>
    /// Starts as an empty array, not null, so a copy with no configured patterns still hands the
    /// tracker a valid array.
    /// </summary>
    string[] patterns = new string[0];

    private SortedList<byte[], string> md5Patterns;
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
        System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
        this.label1 = new System.Windows.Forms.Label();
        this.label2 = new System.Windows.Forms.Label();
        this.browseSourceFilePathButton = new System.Windows.Forms.Button();
        this.openFileBox = new System.Windows.Forms.OpenFileDialog();
        this.label3 = new System.Windows.Forms.Label();
        this.targetPathTextBox = new System.Windows.Forms.TextBox();
        this.browsetargetPathButton = new System.Windows.Forms.Button();
        this.openFolderBox = new System.Windows.Forms.FolderBrowserDialog();
        this.copyFilesButton = new System.Windows.Forms.Button();
        this.startDateDateTimePicker = new System.Windows.Forms.DateTimePicker();
        this.label4 = new System.Windows.Forms.Label();
        this.label5 = new System.Windows.Forms.Label();
        this.endDateDateTimePicker = new System.Windows.Forms.DateTimePicker();
        this.dateFilterEnabledCheckBox = new System.Windows.Forms.CheckBox();
        this.copyFilesCheckBox = new System.Windows.Forms.CheckBox();
        this.deleteSourceFilesCheckBox = new System.Windows.Forms.CheckBox();
        this.md5CheckBox = new System.Windows.Forms.CheckBox();
        this.sha1CheckBox = new System.Windows.Forms.CheckBox();
        this.restoreTargetDatesCheckBox = new System.Windows.Forms.CheckBox();
        this.createRootFolderCheckbox = new System.Windows.Forms.CheckBox();
        this.folderStructureReplicationLevelNumericUpDown = new System.Windows.Forms.NumericUpDown();
        this.controlFolderStructureReplicationCheckbox = new System.Windows.Forms.CheckBox();
        this.sourcesListBox = new System.Windows.Forms.ListBox();
        this.browseSourceFolderPathButton = new System.Windows.Forms.Button();
        this.removeSelectedSourcesButton = new System.Windows.Forms.Button();
        this.fileExtensionExclusionFilterEnabledCheckBox = new System.Windows.Forms.CheckBox();
        this.excludeFileExtensionsTextBox = new System.Windows.Forms.TextBox();
        this.label7 = new System.Windows.Forms.Label();
        this.generateNewNameCheckbox = new System.Windows.Forms.CheckBox();
        this.panel1 = new System.Windows.Forms.Panel();
        this.md5MatchingCheckBox = new System.Windows.Forms.CheckBox();
        this.label6 = new System.Windows.Forms.Label();
        this.configureButton = new System.Windows.Forms.Button();
        this.includeFilterTextBox = new System.Windows.Forms.TextBox();
        ((System.ComponentModel.ISupportInitialize)(this.folderStructureReplicationLevelNumericUpDown)).BeginInit();
        this.panel1.SuspendLayout();
        this.SuspendLayout();
        // 
        // label1
        // 
        this.label1.AutoSize = true;
        this.label1.BackColor = System.Drawing.SystemColors.ButtonFace;
        this.label1.Font = new System.Drawing.Font("Calibri", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
        this.label1.ForeColor = System.Drawing.SystemColors.ActiveCaption;
        this.label1.Location = new System.Drawing.Point(204, 19);
        this.label1.Name = "label1";
        this.label1.Size = new System.Drawing.Size(83, 23);
        this.label1.TabIndex = 0;
        this.label1.Text = "CopyFiles";
        // 
        // label2
        // 
        this.label2.AutoSize = true;
        this.label2.Location = new System.Drawing.Point(21, 47);
        this.label2.Name = "label2";
        this.label2.Size = new System.Drawing.Size(79, 13);
        this.label2.TabIndex = 1;
        this.label2.Text = "Select Sources";
        // 
        // browseSourceFilePathButton
        // 
        this.browseSourceFilePathButton.Location = new System.Drawing.Point(393, 47);
        this.browseSourceFilePathButton.Name = "browseSourceFilePathButton";
        this.browseSourceFilePathButton.Size = new System.Drawing.Size(75, 23);
        this.browseSourceFilePathButton.TabIndex = 2;
        this.browseSourceFilePathButton.Text = "+ File";
        this.browseSourceFilePathButton.UseVisualStyleBackColor = true;
        this.browseSourceFilePathButton.Click += new System.EventHandler(this.browseSourcePathButton_Click);
        // 
        // openFileBox
        // 
        this.openFileBox.FileName = "openFileDialog1";
        // 
        // label3
        // 
        this.label3.AutoSize = true;
        this.label3.Location = new System.Drawing.Point(21, 151);
        this.label3.Name = "label3";
        this.label3.Size = new System.Drawing.Size(96, 13);
        this.label3.TabIndex = 4;
        this.label3.Text = "Select Target Path";
        // 
        // targetPathTextBox
        // 
        this.targetPathTextBox.AllowDrop = true;
        this.targetPathTextBox.Location = new System.Drawing.Point(123, 148);
        this.targetPathTextBox.Name = "targetPathTextBox";
        this.targetPathTextBox.Size = new System.Drawing.Size(264, 20);
        this.targetPathTextBox.TabIndex = 5;
        this.targetPathTextBox.DragDrop += new System.Windows.Forms.DragEventHandler(this.targetPathTextBox_DragDrop);
        this.targetPathTextBox.DragOver += new System.Windows.Forms.DragEventHandler(this.targetPathTextBox_DragOver);
        // 
        // browsetargetPathButton
        // 
        this.browsetargetPathButton.Location = new System.Drawing.Point(393, 146);
        this.browsetargetPathButton.Name = "browsetargetPathButton";
        this.browsetargetPathButton.Size = new System.Drawing.Size(75, 23);
        this.browsetargetPathButton.TabIndex = 6;
        this.browsetargetPathButton.Text = "Browse";
        this.browsetargetPathButton.UseVisualStyleBackColor = true;
        this.browsetargetPathButton.Click += new System.EventHandler(this.browseTargetPathButton_Click);
        // 
        // copyFilesButton
        // 
        this.copyFilesButton.Location = new System.Drawing.Point(207, 476);
        this.copyFilesButton.Name = "copyFilesButton";
        this.copyFilesButton.Size = new System.Drawing.Size(75, 23);
        this.copyFilesButton.TabIndex = 7;
        this.copyFilesButton.Text = "Copy Files";
        this.copyFilesButton.UseVisualStyleBackColor = true;
        this.copyFilesButton.Click += new System.EventHandler(this.copyFilesButton_Click);
        // 
        // startDateDateTimePicker
        // 
        this.startDateDateTimePicker.Location = new System.Drawing.Point(123, 253);
        this.startDateDateTimePicker.Name = "startDateDateTimePicker";
        this.startDateDateTimePicker.Size = new System.Drawing.Size(200, 20);
        this.startDateDateTimePicker.TabIndex = 8;
        this.startDateDateTimePicker.ValueChanged += new System.EventHandler(this.dateDateTimePicker_ValueChanged);
        // 
        // label4
        // 
        this.label4.AutoSize = true;
        this.label4.Location = new System.Drawing.Point(62, 253);
        this.label4.Name = "label4";
        this.label4.Size = new System.Drawing.Size(55, 13);
        this.label4.TabIndex = 9;
        this.label4.Text = "Start Date";
        // 
        // label5
        // 
        this.label5.AutoSize = true;
        this.label5.Location = new System.Drawing.Point(65, 283);
        this.label5.Name = "label5";
        this.label5.Size = new System.Drawing.Size(52, 13);
        this.label5.TabIndex = 10;
        this.label5.Text = "End Date";
        // 
        // endDateDateTimePicker
        // 
        this.endDateDateTimePicker.Location = new System.Drawing.Point(123, 283);
        this.endDateDateTimePicker.Name = "endDateDateTimePicker";
        this.endDateDateTimePicker.Size = new System.Drawing.Size(200, 20);
        this.endDateDateTimePicker.TabIndex = 11;
        this.endDateDateTimePicker.ValueChanged += new System.EventHandler(this.dateDateTimePicker_ValueChanged);
        // 
        // dateFilterEnabledCheckBox
        // 
        this.dateFilterEnabledCheckBox.AutoSize = true;
        this.dateFilterEnabledCheckBox.Location = new System.Drawing.Point(27, 230);
        this.dateFilterEnabledCheckBox.Name = "dateFilterEnabledCheckBox";
        this.dateFilterEnabledCheckBox.Size = new System.Drawing.Size(110, 17);
        this.dateFilterEnabledCheckBox.TabIndex = 12;
        this.dateFilterEnabledCheckBox.Text = "Enable Date Filter";
        this.dateFilterEnabledCheckBox.UseVisualStyleBackColor = true;
        // 
        // copyFilesCheckBox
        // 
        this.copyFilesCheckBox.AutoSize = true;
        this.copyFilesCheckBox.Checked = true;
        this.copyFilesCheckBox.CheckState = System.Windows.Forms.CheckState.Checked;
        this.copyFilesCheckBox.Location = new System.Drawing.Point(35, 376);
        this.copyFilesCheckBox.Name = "copyFilesCheckBox";
        this.copyFilesCheckBox.Size = new System.Drawing.Size(74, 17);
        this.copyFilesCheckBox.TabIndex = 13;
        this.copyFilesCheckBox.Text = "Copy Files";
        this.copyFilesCheckBox.UseVisualStyleBackColor = true;
        this.copyFilesCheckBox.CheckedChanged += new System.EventHandler(this.copyFilesCheckBox_CheckedChanged);
        // 
        // deleteSourceFilesCheckBox
        // 
        this.deleteSourceFilesCheckBox.AutoSize = true;
        this.deleteSourceFilesCheckBox.Location = new System.Drawing.Point(35, 422);
        this.deleteSourceFilesCheckBox.Name = "deleteSourceFilesCheckBox";
        this.deleteSourceFilesCheckBox.Size = new System.Drawing.Size(154, 17);
        this.deleteSourceFilesCheckBox.TabIndex = 14;
        this.deleteSourceFilesCheckBox.Text = "Delete Source Files (Move)";
        this.deleteSourceFilesCheckBox.UseVisualStyleBackColor = true;
        // 
        // md5CheckBox
        // 
        this.md5CheckBox.AutoSize = true;
        this.md5CheckBox.Location = new System.Drawing.Point(216, 444);
        this.md5CheckBox.Name = "md5CheckBox";
        this.md5CheckBox.Size = new System.Drawing.Size(131, 17);
        this.md5CheckBox.TabIndex = 15;
        this.md5CheckBox.Text = "Log MD5 Source Files";
        this.md5CheckBox.UseVisualStyleBackColor = true;
        // 
        // sha1CheckBox
        // 
        this.sha1CheckBox.AutoSize = true;
        this.sha1CheckBox.Location = new System.Drawing.Point(35, 445);
        this.sha1CheckBox.Name = "sha1CheckBox";
        this.sha1CheckBox.Size = new System.Drawing.Size(136, 17);
        this.sha1CheckBox.TabIndex = 16;
        this.sha1CheckBox.Text = "Log SHA1 Source Files";
        this.sha1CheckBox.UseVisualStyleBackColor = true;
        // 
        // restoreTargetDatesCheckBox
        // 
        this.restoreTargetDatesCheckBox.AutoSize = true;
        this.restoreTargetDatesCheckBox.Checked = true;
        this.restoreTargetDatesCheckBox.CheckState = System.Windows.Forms.CheckState.Checked;
        this.restoreTargetDatesCheckBox.Location = new System.Drawing.Point(35, 399);
        this.restoreTargetDatesCheckBox.Name = "restoreTargetDatesCheckBox";
        this.restoreTargetDatesCheckBox.Size = new System.Drawing.Size(128, 17);
        this.restoreTargetDatesCheckBox.TabIndex = 17;
        this.restoreTargetDatesCheckBox.Text = "Restore Target Dates";
        this.restoreTargetDatesCheckBox.UseVisualStyleBackColor = true;
        // 
        // createRootFolderCheckbox
        // 
        this.createRootFolderCheckbox.AutoSize = true;
        this.createRootFolderCheckbox.Checked = true;
        this.createRootFolderCheckbox.CheckState = System.Windows.Forms.CheckState.Checked;
        this.createRootFolderCheckbox.Location = new System.Drawing.Point(216, 399);
        this.createRootFolderCheckbox.Name = "createRootFolderCheckbox";
        this.createRootFolderCheckbox.Size = new System.Drawing.Size(115, 17);
        this.createRootFolderCheckbox.TabIndex = 18;
        this.createRootFolderCheckbox.Text = "Create Root Folder";
        this.createRootFolderCheckbox.UseVisualStyleBackColor = true;
        this.createRootFolderCheckbox.CheckedChanged += new System.EventHandler(this.createRootFolderCheckbox_CheckedChanged);
        // 
        // folderStructureReplicationLevelNumericUpDown
        // 
        this.folderStructureReplicationLevelNumericUpDown.Location = new System.Drawing.Point(401, 420);
        this.folderStructureReplicationLevelNumericUpDown.Maximum = new decimal(new int[] {
            1000,
            0,
            0,
            0});
        this.folderStructureReplicationLevelNumericUpDown.Name = "folderStructureReplicationLevelNumericUpDown";
        this.folderStructureReplicationLevelNumericUpDown.Size = new System.Drawing.Size(54, 20);
        this.folderStructureReplicationLevelNumericUpDown.TabIndex = 19;
        // 
        // controlFolderStructureReplicationCheckbox
        // 
        this.controlFolderStructureReplicationCheckbox.AutoSize = true;
        this.controlFolderStructureReplicationCheckbox.Checked = true;
        this.controlFolderStructureReplicationCheckbox.CheckState = System.Windows.Forms.CheckState.Checked;
        this.controlFolderStructureReplicationCheckbox.Location = new System.Drawing.Point(216, 421);
        this.controlFolderStructureReplicationCheckbox.Name = "controlFolderStructureReplicationCheckbox";
        this.controlFolderStructureReplicationCheckbox.Size = new System.Drawing.Size(179, 17);
        this.controlFolderStructureReplicationCheckbox.TabIndex = 20;
        this.controlFolderStructureReplicationCheckbox.Text = "Folder Replication Beyond Level";
        this.controlFolderStructureReplicationCheckbox.UseVisualStyleBackColor = true;
        // 
        // sourcesListBox
        // 
        this.sourcesListBox.AllowDrop = true;
        this.sourcesListBox.FormattingEnabled = true;
        this.sourcesListBox.Location = new System.Drawing.Point(123, 47);
        this.sourcesListBox.Name = "sourcesListBox";
        this.sourcesListBox.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended;
        this.sourcesListBox.Size = new System.Drawing.Size(264, 95);
        this.sourcesListBox.TabIndex = 23;
        this.sourcesListBox.DragDrop += new System.Windows.Forms.DragEventHandler(this.sourcesListBox_DragDrop);
        this.sourcesListBox.DragOver += new System.Windows.Forms.DragEventHandler(this.sourcesListBox_DragOver);
        this.sourcesListBox.KeyDown += new System.Windows.Forms.KeyEventHandler(this.sourcesListBox_KeyDown);
        // 
        // browseSourceFolderPathButton
        // 
        this.browseSourceFolderPathButton.Location = new System.Drawing.Point(394, 76);
        this.browseSourceFolderPathButton.Name = "browseSourceFolderPathButton";
        this.browseSourceFolderPathButton.Size = new System.Drawing.Size(75, 23);
        this.browseSourceFolderPathButton.TabIndex = 24;
        this.browseSourceFolderPathButton.Text = "+ Folder";
        this.browseSourceFolderPathButton.UseVisualStyleBackColor = true;
        this.browseSourceFolderPathButton.Click += new System.EventHandler(this.browseSourceFolderPathButton_Click);
        // 
        // removeSelectedSourcesButton
        // 
        this.removeSelectedSourcesButton.Location = new System.Drawing.Point(393, 105);
        this.removeSelectedSourcesButton.Name = "removeSelectedSourcesButton";
        this.removeSelectedSourcesButton.Size = new System.Drawing.Size(75, 23);
        this.removeSelectedSourcesButton.TabIndex = 25;
        this.removeSelectedSourcesButton.Text = "- Selected";
        this.removeSelectedSourcesButton.UseVisualStyleBackColor = true;
        this.removeSelectedSourcesButton.Click += new System.EventHandler(this.removeSelectedSourcesButton_Click);
        // 
        // fileExtensionExclusionFilterEnabledCheckBox
        // 
        this.fileExtensionExclusionFilterEnabledCheckBox.AutoSize = true;
        this.fileExtensionExclusionFilterEnabledCheckBox.Location = new System.Drawing.Point(27, 310);
        this.fileExtensionExclusionFilterEnabledCheckBox.Name = "fileExtensionExclusionFilterEnabledCheckBox";
        this.fileExtensionExclusionFilterEnabledCheckBox.Size = new System.Drawing.Size(200, 17);
        this.fileExtensionExclusionFilterEnabledCheckBox.TabIndex = 26;
        this.fileExtensionExclusionFilterEnabledCheckBox.Text = "Enable File Extension Exclusion Filter";
        this.fileExtensionExclusionFilterEnabledCheckBox.UseVisualStyleBackColor = true;
        this.fileExtensionExclusionFilterEnabledCheckBox.CheckedChanged += new System.EventHandler(this.fileExtensionExclusionFilterEnabledCheckBox_CheckedChanged);
        // 
        // excludeFileExtensionsTextBox
        // 
        this.excludeFileExtensionsTextBox.AllowDrop = true;
        this.excludeFileExtensionsTextBox.Location = new System.Drawing.Point(123, 334);
        this.excludeFileExtensionsTextBox.Name = "excludeFileExtensionsTextBox";
        this.excludeFileExtensionsTextBox.ReadOnly = true;
        this.excludeFileExtensionsTextBox.Size = new System.Drawing.Size(200, 20);
        this.excludeFileExtensionsTextBox.TabIndex = 27;
        this.excludeFileExtensionsTextBox.KeyDown += new System.Windows.Forms.KeyEventHandler(this.excludeFileExtensionsTextBox_KeyDown);
        // 
        // label7
        // 
        this.label7.AutoSize = true;
        this.label7.Font = new System.Drawing.Font("Arial", 6.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
        this.label7.Location = new System.Drawing.Point(231, 313);
        this.label7.Name = "label7";
        this.label7.Size = new System.Drawing.Size(227, 11);
        this.label7.TabIndex = 28;
        this.label7.Text = "* Separate extensions with spaces - no wildcards";
        // 
        // generateNewNameCheckbox
        // 
        this.generateNewNameCheckbox.AutoSize = true;
        this.generateNewNameCheckbox.Location = new System.Drawing.Point(216, 376);
        this.generateNewNameCheckbox.Name = "generateNewNameCheckbox";
        this.generateNewNameCheckbox.Size = new System.Drawing.Size(219, 17);
        this.generateNewNameCheckbox.TabIndex = 30;
        this.generateNewNameCheckbox.Text = "Generate new name on filename collision";
        this.generateNewNameCheckbox.UseVisualStyleBackColor = true;
        // 
        // panel1
        // 
        this.panel1.Controls.Add(this.md5MatchingCheckBox);
        this.panel1.Controls.Add(this.label6);
        this.panel1.Controls.Add(this.configureButton);
        this.panel1.Controls.Add(this.includeFilterTextBox);
        this.panel1.Controls.Add(this.label2);
        this.panel1.Controls.Add(this.generateNewNameCheckbox);
        this.panel1.Controls.Add(this.label1);
        this.panel1.Controls.Add(this.label7);
        this.panel1.Controls.Add(this.browseSourceFilePathButton);
        this.panel1.Controls.Add(this.excludeFileExtensionsTextBox);
        this.panel1.Controls.Add(this.label3);
        this.panel1.Controls.Add(this.fileExtensionExclusionFilterEnabledCheckBox);
        this.panel1.Controls.Add(this.targetPathTextBox);
        this.panel1.Controls.Add(this.removeSelectedSourcesButton);
        this.panel1.Controls.Add(this.browsetargetPathButton);
        this.panel1.Controls.Add(this.browseSourceFolderPathButton);
        this.panel1.Controls.Add(this.copyFilesButton);
        this.panel1.Controls.Add(this.sourcesListBox);
        this.panel1.Controls.Add(this.startDateDateTimePicker);
        this.panel1.Controls.Add(this.controlFolderStructureReplicationCheckbox);
        this.panel1.Controls.Add(this.label4);
        this.panel1.Controls.Add(this.folderStructureReplicationLevelNumericUpDown);
        this.panel1.Controls.Add(this.label5);
        this.panel1.Controls.Add(this.createRootFolderCheckbox);
        this.panel1.Controls.Add(this.endDateDateTimePicker);
        this.panel1.Controls.Add(this.restoreTargetDatesCheckBox);
        this.panel1.Controls.Add(this.dateFilterEnabledCheckBox);
        this.panel1.Controls.Add(this.sha1CheckBox);
        this.panel1.Controls.Add(this.copyFilesCheckBox);
        this.panel1.Controls.Add(this.md5CheckBox);
        this.panel1.Controls.Add(this.deleteSourceFilesCheckBox);
        this.panel1.Dock = System.Windows.Forms.DockStyle.Fill;
        this.panel1.Location = new System.Drawing.Point(0, 0);
        this.panel1.Name = "panel1";
        this.panel1.Size = new System.Drawing.Size(490, 522);
        this.panel1.TabIndex = 31;
        this.panel1.Paint += new System.Windows.Forms.PaintEventHandler(this.panel1_Paint);
        // 
        // md5MatchingCheckBox
        // 
        this.md5MatchingCheckBox.AutoSize = true;
        this.md5MatchingCheckBox.Location = new System.Drawing.Point(27, 207);
        this.md5MatchingCheckBox.Name = "md5MatchingCheckBox";
        this.md5MatchingCheckBox.Size = new System.Drawing.Size(126, 17);
        this.md5MatchingCheckBox.TabIndex = 36;
        this.md5MatchingCheckBox.Text = "MD5 Matching Mode";
        this.md5MatchingCheckBox.UseVisualStyleBackColor = true;
        this.md5MatchingCheckBox.CheckedChanged += new System.EventHandler(this.md5MatchingCheckBox_CheckedChanged);
        // 
        // label6
        // 
        this.label6.AutoSize = true;
        this.label6.Location = new System.Drawing.Point(24, 177);
        this.label6.Name = "label6";
        this.label6.Size = new System.Drawing.Size(91, 13);
        this.label6.TabIndex = 35;
        this.label6.Text = "Inclusive Patterns";
        // 
        // configureButton
        // 
        this.configureButton.Location = new System.Drawing.Point(393, 172);
        this.configureButton.Name = "configureButton";
        this.configureButton.Size = new System.Drawing.Size(75, 23);
        this.configureButton.TabIndex = 34;
        this.configureButton.Text = "Configure";
        this.configureButton.UseVisualStyleBackColor = true;
        this.configureButton.Click += new System.EventHandler(this.configureButton_Click);
        // 
        // includeFilterTextBox
        // 
        this.includeFilterTextBox.AllowDrop = true;
        this.includeFilterTextBox.Location = new System.Drawing.Point(123, 174);
        this.includeFilterTextBox.Name = "includeFilterTextBox";
        this.includeFilterTextBox.ReadOnly = true;
        this.includeFilterTextBox.Size = new System.Drawing.Size(264, 20);
        this.includeFilterTextBox.TabIndex = 33;
        // 
        // MainForm
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.ClientSize = new System.Drawing.Size(490, 522);
        this.Controls.Add(this.panel1);
        this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
        this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
        this.MaximizeBox = false;
        this.Name = "MainForm";
        this.ShowIcon = false;
        this.Text = "CopyFiles";
        this.Load += new System.EventHandler(this.MainForm_Load);
        ((System.ComponentModel.ISupportInitialize)(this.folderStructureReplicationLevelNumericUpDown)).EndInit();
        this.panel1.ResumeLayout(false);
        this.panel1.PerformLayout();
        this.ResumeLayout(false);

    }

    private Label label1;
    private Label label2;
    private Button browseSourceFilePathButton;
    private OpenFileDialog openFileBox;
    private Label label3;
    private TextBox targetPathTextBox;
    private Button browsetargetPathButton;
    private FolderBrowserDialog openFolderBox;
    private Button copyFilesButton;
    private DateTimePicker startDateDateTimePicker;
    private Label label4;
    private Label label5;
    private DateTimePicker endDateDateTimePicker;
    private CheckBox dateFilterEnabledCheckBox;
    private CheckBox copyFilesCheckBox;
    private CheckBox deleteSourceFilesCheckBox;
    private CheckBox md5CheckBox;
    private CheckBox sha1CheckBox;
    private CheckBox restoreTargetDatesCheckBox;
    private CheckBox createRootFolderCheckbox;
    private NumericUpDown folderStructureReplicationLevelNumericUpDown;
    private CheckBox controlFolderStructureReplicationCheckbox;
    private ListBox sourcesListBox;
    private Button browseSourceFolderPathButton;
    private Button removeSelectedSourcesButton;
    private CheckBox fileExtensionExclusionFilterEnabledCheckBox;
    private TextBox excludeFileExtensionsTextBox;
    private Label label7;
    private CheckBox generateNewNameCheckbox;
    private Panel panel1;
    private TextBox includeFilterTextBox;
    private Label label6;
    private Button configureButton;
    private CheckBox md5MatchingCheckBox;

    string md5ListPath_;
    /// <summary>
    /// Passed to the tracker as md5SourcePath. Load sets it to the settings file path, and the
    /// matching-mode Configure dialog replaces it with the chosen file.
    /// </summary>
    public string md5ListPath { get { return md5ListPath_; } set { md5ListPath_ = value; } }
    /// <summary>
    /// SortedList needs this comparer because byte[] does not implement IComparable, so ordering by
    /// the default comparer would fail.
    /// </summary>
    public SortedList<byte[], string> MD5Patterns = new SortedList<byte[], string>(ByteArrayComparer.Singleton);

    public MainForm()
    {
        InitializeComponent();        
    }

    private void browseSourcePathButton_Click(object sender, EventArgs e)
    {
        openFileBox.Title = "Select Text File";
        openFileBox.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
        openFileBox.Filter = "Text Files|*.txt";
        openFileBox.FileName = "CopyFiles.txt";
        openFileBox.ValidateNames = true;

        // Only an OK result adds the path; the list does not reject duplicates.
        if (openFileBox.ShowDialog() == DialogResult.OK)
            sourcesListBox.Items.Add(openFileBox.FileName);

    }

    private void browseTargetPathButton_Click(object sender, EventArgs e)
    {
        openFolderBox.Description = "Select Destination Path";
        if (openFolderBox.ShowDialog() == DialogResult.OK)
            targetPathTextBox.Text = openFolderBox.SelectedPath;
    }

    /// <summary>
    /// Shared by both pickers: touching either date turns the date filter on, but nothing here
    /// turns it back off.
    /// </summary>
    private void dateDateTimePicker_ValueChanged(object sender, EventArgs e)
    {
        dateFilterEnabledCheckBox.Checked = true;
    }

    private void copyFilesButton_Click(object sender, EventArgs e)
    {
        try
        {
            // The panel is disabled because the loops below call Application.DoEvents, which would
            // otherwise let the user edit settings or start a second copy mid-run.
            panel1.Enabled = false;
            //for files on drive.
            string[] sources = new string[sourcesListBox.Items.Count];
            // `as string` gives null for a non-string item; every path added in this form is a
            // string.
            for (int j = 0; j < sourcesListBox.Items.Count; j++)
                sources[j] = sourcesListBox.Items[j] as string;
            //if things not set properly

            if (md5MatchingCheckBox.Checked && string.IsNullOrEmpty(md5ListPath))
                md5ListPath = includeFilterTextBox.Text;
            using (ProgressForm f = new ProgressForm())
            {
                // Exclusions are trimmed, double spaces collapsed and split with empties removed,
                // e.g. " .tmp  .log " gives [".tmp", ".log"]; this array is filled even when the
                // filter is off, while combinedExcludeFileExtension is empty then. An unchecked
                // replication box sends level -1; checked with 2 sends 2.
                Copier.operationTracker tracker = new Copier.operationTracker()
                {
                    excludeFileExtensions = excludeFileExtensionsTextBox.Text.Trim().Replace("  ", " ").Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries),

                    patterns = this.patterns,

                    sourcePaths = sources,
                    targetPath = targetPathTextBox.Text,
                    useDateFilter = dateFilterEnabledCheckBox.Checked,
                    startDate = startDateDateTimePicker.Value,
                    endDate = endDateDateTimePicker.Value,
                    ownerWindow = f,
                    md5 = md5CheckBox.Checked,
                    sha1 = sha1CheckBox.Checked,
                    md5Matching = md5MatchingCheckBox.Checked,
                    md5SourcePath = md5ListPath,
                    restoreTargetDates = restoreTargetDatesCheckBox.Checked,
                    copyFiles = copyFilesCheckBox.Checked,
                    deleteSourceFiles = deleteSourceFilesCheckBox.Checked,
                    confirm = true,
                    generateNewName = generateNewNameCheckbox.Checked,
                    createRootFolder = createRootFolderCheckbox.Checked,

                    combinedExcludeFileExtension = fileExtensionExclusionFilterEnabledCheckBox.Checked ? excludeFileExtensionsTextBox.Text : "",

                    folderLevelToExcludeFromReplication = controlFolderStructureReplicationCheckbox.Checked ? (int)folderStructureReplicationLevelNumericUpDown.Value : -1
                };

                // BeginInvoke runs Copier.copyFiles on a thread-pool thread; the lambda captures
                // tracker and this form, so both are shared with that thread.
                TaldetorDiscovery.win32api.Action action = new TaldetorDiscovery.win32api.Action(() => Copier.copyFiles(tracker, this));

                IAsyncResult asyncResult = action.BeginInvoke(null, null);

                // The first update runs before Show so the progress form opens with the tracker's
                // starting state.
                f.updateFromTracker(tracker);

                f.Show();

                // Polls every 10 ms, copying tracker state to the form and pumping messages so
                // both windows stay responsive until the background call finishes.
                while (!asyncResult.IsCompleted)
                {
                    System.Threading.Thread.Sleep(10);
                    f.updateFromTracker(tracker);
                    Application.DoEvents();
                }

                // Set only after the worker finished, so the next update can show completion.
                tracker.isComplete = true;
                try
                {
                    // EndInvoke rethrows any exception from copyFiles. One whose message contains
                    // lowercase "cancel" is swallowed; any other reaches the outer catch blocks.
                    action.EndInvoke(asyncResult);
                }
                catch (Exception ex)
                {
                    if (!ex.Message.Contains("cancel")) throw;
                }

                f.updateFromTracker(tracker);

                // On cancel the progress form's button is re-enabled and relabeled OK so the user
                // has a way to close it.
                if (tracker.cancel)
                {
                    MessageBox.Show(f, "Copy operation was canceled.");
                    f.cancelButton.Enabled = true;
                    f.cancelButton.Text = "OK";
                }
                else
                {
                    MessageBox.Show(f, "Done copying files!  Please check log file.");
                }

                // Keeps pumping messages until the user hides the progress form; only then does
                // the using block dispose it.
                while (f.Visible)
                {
                    Application.DoEvents();
                    System.Threading.Thread.Sleep(100);

                }
            }
        }
        catch (ArgumentException ex)
        {
            // Argument errors show their bare message, while other failures get an "Error:: "
            // prefix.
            MessageBox.Show(this, ex.Message, "Error");

        }
        catch (Exception ex)
        {
            MessageBox.Show(this, "Error:: " + ex.Message, "Error");
        }
        finally
        {
            // Runs on every path, including errors, so the settings panel never stays locked.
            panel1.Enabled = true;
        }
    }

    private void copyFilesCheckBox_CheckedChanged(object sender, EventArgs e)
    {
        // Restoring dates and deleting sources only make sense when files are copied, so both
        // follow this box.
        restoreTargetDatesCheckBox.Enabled = copyFilesCheckBox.Checked;
        deleteSourceFilesCheckBox.Enabled = copyFilesCheckBox.Checked;
    }

    private void createRootFolderCheckbox_CheckedChanged(object sender, EventArgs e)
    {

    }

    private void targetPathTextBox_DragOver(object sender, DragEventArgs e)
    {
        // Accepts the drop only when the first dropped item is an existing directory; otherwise
        // Effect stays None and the drop is refused.
        if (e.Data.GetDataPresent(DataFormats.FileDrop))
        {
            String[] DroppedFiles = (String[])e.Data.GetData(DataFormats.FileDrop);
            if (Directory.Exists(DroppedFiles[0]))
            {//directory
                e.Effect = DragDropEffects.Copy;
            }
        }
    }

    private void targetPathTextBox_DragDrop(object sender, DragEventArgs e)
    {
        if (e.Data.GetDataPresent(DataFormats.FileDrop))
        {
            String[] DroppedFiles = (String[])e.Data.GetData(DataFormats.FileDrop);
            if (Directory.Exists(DroppedFiles[0]))
            {//directory
                e.Effect = DragDropEffects.Copy;
                // Only the first dropped directory is used; any other dropped items are ignored.
                targetPathTextBox.Text = DroppedFiles[0];
            }
        }
    }

    private void sourcesListBox_DragDrop(object sender, DragEventArgs e)
    {
        if (e.Data.GetDataPresent(DataFormats.FileDrop))
        {
            e.Effect = DragDropEffects.Copy;
            string[] filesAndFolders = (string[])e.Data.GetData(DataFormats.FileDrop);
            // AddRange needs object[], so the dropped paths are copied into one. Every file and
            // folder is added without checks for existence or duplicates.
            object[] objArray = new object[filesAndFolders.Length];
            filesAndFolders.CopyTo(objArray, 0);
            sourcesListBox.Items.AddRange(objArray);
        }
    }

    private void sourcesListBox_DragOver(object sender, DragEventArgs e)
    {
        if (e.Data.GetDataPresent(DataFormats.FileDrop))
        {
            e.Effect = DragDropEffects.Copy;
        }
    }

    private void browseSourceFolderPathButton_Click(object sender, EventArgs e)
    {
        openFolderBox.Description = "Select Source Path";
        if (openFolderBox.ShowDialog() == DialogResult.OK)
            sourcesListBox.Items.Add(openFolderBox.SelectedPath);
    }

    private void removeSelectedSourcesButton_Click(object sender, EventArgs e)
    {
        if (sourcesListBox.SelectedItem != null)
        {
            // The selection is snapshotted first, because removing items changes the live
            // SelectedItems collection being walked.
            object[] selItemObjArray = new object[sourcesListBox.SelectedItems.Count];
            sourcesListBox.SelectedItems.CopyTo(selItemObjArray, 0);
            foreach (object o in selItemObjArray)
                sourcesListBox.Items.Remove(o);
        }
    }

    private void sourcesListBox_KeyDown(object sender, KeyEventArgs e)
    {
        // Delete removes only the item at SelectedIndex, the lowest selected one, even when
        // several are selected.
        if (e.KeyCode == Keys.Delete)
            if (sourcesListBox.SelectedIndex >= 0)
                sourcesListBox.Items.RemoveAt(sourcesListBox.SelectedIndex);
    }

    private void MainForm_Load(object sender, EventArgs e)
    {
        try
        {
            // This local list shadows the patterns field until it is copied into it below.
            List<string> patterns = new List<string>();
            ExtensionsForm.loadSettings(ExtensionsForm.joinPaths(ExtensionsForm.folder, ExtensionsForm.name), ref patterns);
            // The settings file doubles as the default hash list, so matching mode detected here
            // works without picking a file.
            md5ListPath = ExtensionsForm.joinPaths(ExtensionsForm.folder, ExtensionsForm.name);

            //md5 matching detected if the 1st line has no column delimiter, is not a file path and has the length of a hash
            if (patterns.Count > 0 && (!patterns[0].Contains("|") && !File.Exists(patterns[0])) && patterns[0].Length == 32)
            {//md5 matching detected
                // Setting Checked fires md5MatchingCheckBox_CheckedChanged, which forces MD5
                // logging on and shows ".MD5" in the include box.
                md5MatchingCheckBox.Checked = true;
            }
            this.patterns = patterns.ToArray();

            if (!md5MatchingCheckBox.Checked)
            {
                includeFilterTextBox.Text = string.Join(" ", this.patterns);
            }
            else
            {
                if (File.Exists(includeFilterTextBox.Text))
                {
                    includeFilterTextBox.Text = ".MD5";
                }
                //md5
                this.patterns = patterns.ToArray();
            }
        }
        catch
        {
        }
        // Runs even when loading failed, since the empty catch above swallows every error: the
        // exclusion filter is on only if its box already holds text.
        fileExtensionExclusionFilterEnabledCheckBox.Checked = !string.IsNullOrEmpty(excludeFileExtensionsTextBox.Text);
    }

    private void patternsButton_Click(object sender, EventArgs e)
    {

    }

    private void fileExtensionExclusionFilterEnabledCheckBox_CheckedChanged(object sender, EventArgs e)
    {
        // The exclusion box is editable only while its filter is enabled.
        excludeFileExtensionsTextBox.ReadOnly = !(fileExtensionExclusionFilterEnabledCheckBox.Checked);
    }

    private void excludeFileExtensionsTextBox_KeyDown(object sender, KeyEventArgs e)
    {
        if (excludeFileExtensionsTextBox.ReadOnly)
        {
            // A key press in the read-only box turns the filter on; its CheckedChanged handler
            // then clears ReadOnly so typing can continue.
            fileExtensionExclusionFilterEnabledCheckBox.Checked = true;
        }
    }

    void InclusionPatternsDialog()
    {
        // Normal mode edits extension patterns in ExtensionsForm; matching mode instead picks a
        // hash list file.
        if (!md5MatchingCheckBox.Checked)
        {
            using (ExtensionsForm eForm = new ExtensionsForm())
            {
                if (eForm.ShowDialog() == DialogResult.OK)
                {
                    // Patterns change only on OK; cancelling keeps the previous array and text.
                    patterns = eForm.SearchPatterns.ToArray();
                    includeFilterTextBox.Text = string.Join(" ", patterns);
                }
            }
        }
        else
        {
            using (OpenFileDialog ofd = new OpenFileDialog())
            {
                if (ofd.ShowDialog() == DialogResult.OK)
                {
                    // The dialog has no filter, so any file can become the hash list; the box just
                    // shows ".MD5".
                    md5ListPath = ofd.FileName;
                    includeFilterTextBox.Text = ".MD5";
                }
            }
        }
    }

    void addMD5Pattern(string pattern)
    {
        pattern = pattern.Trim();
        if (!string.IsNullOrEmpty(pattern))
        {
            byte[] bytes = HexConverter.Convert(pattern);
            // Blank lines are skipped after trimming. SortedList.Add throws ArgumentException when
            // the comparer finds an equal key already present.
            MD5Patterns.Add(bytes, pattern);
        }
    }

    private void configureButton_Click(object sender, EventArgs e)
    {
        InclusionPatternsDialog();
    }

    private void md5MatchingCheckBox_CheckedChanged(object sender, EventArgs e)
    {
        // OR keeps MD5 logging on while matching and leaves the user's earlier choice when
        // matching is turned off; the box is locked while matching so logging cannot be disabled.
        md5CheckBox.Checked = md5MatchingCheckBox.Checked | md5CheckBox.Checked;
        md5CheckBox.Enabled = !md5MatchingCheckBox.Checked;
        // Configure stays enabled: in matching mode it picks the hash list file. The box then
        // shows ".MD5" instead of the pattern list.
        configureButton.Enabled = true;
        // Leaving matching mode restores the joined pattern list, e.g. ["*.jpg", "*.png"] shows
        // "*.jpg *.png".
        if (!md5MatchingCheckBox.Checked)
        { 
                includeFilterTextBox.Text = string.Join(" ", patterns);
        }
        else
            includeFilterTextBox.Text = ".MD5";
    }

    private void panel1_Paint(object sender, PaintEventArgs e)
    {

    }

}
