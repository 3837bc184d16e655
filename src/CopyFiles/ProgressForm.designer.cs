namespace CopyFiles
{
    partial class ProgressForm
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.statusCaptionLabel = new System.Windows.Forms.Label();
            this.cancelButton = new System.Windows.Forms.Button();
            this.filesCopiedCaptionLabel = new System.Windows.Forms.Label();
            this.statusLabel = new System.Windows.Forms.Label();
            this.filesCopiedLabel = new System.Windows.Forms.Label();
            this.filesFoundLabel = new System.Windows.Forms.Label();
            this.filesFoundCaptionLabel = new System.Windows.Forms.Label();
            this.excludedByDateLabel = new System.Windows.Forms.Label();
            this.excludeDateCaption = new System.Windows.Forms.Label();
            this.excludedByExtensionLabel = new System.Windows.Forms.Label();
            this.excludeExtCaption = new System.Windows.Forms.Label();
            this.saveStatsButton = new System.Windows.Forms.Button();
            this.copyStatsButton = new System.Windows.Forms.Button();
            this.saveFileDialog1 = new System.Windows.Forms.SaveFileDialog();
            this.SuspendLayout();
            // 
            // statusCaptionLabel
            // 
            this.statusCaptionLabel.AutoSize = true;
            this.statusCaptionLabel.Location = new System.Drawing.Point(12, 17);
            this.statusCaptionLabel.Name = "statusCaptionLabel";
            this.statusCaptionLabel.Size = new System.Drawing.Size(40, 13);
            this.statusCaptionLabel.TabIndex = 0;
            this.statusCaptionLabel.Text = "Status:";
            // 
            // cancelButton
            // 
            this.cancelButton.Location = new System.Drawing.Point(143, 132);
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.Size = new System.Drawing.Size(75, 23);
            this.cancelButton.TabIndex = 1;
            this.cancelButton.Text = "Cancel";
            this.cancelButton.UseVisualStyleBackColor = true;
            this.cancelButton.Click += new System.EventHandler(this.cancelButton_Click);
            // 
            // filesCopiedCaptionLabel
            // 
            this.filesCopiedCaptionLabel.AutoSize = true;
            this.filesCopiedCaptionLabel.Location = new System.Drawing.Point(12, 54);
            this.filesCopiedCaptionLabel.Name = "filesCopiedCaptionLabel";
            this.filesCopiedCaptionLabel.Size = new System.Drawing.Size(91, 13);
            this.filesCopiedCaptionLabel.TabIndex = 2;
            this.filesCopiedCaptionLabel.Text = "Files to be Copied";
            this.filesCopiedCaptionLabel.Click += new System.EventHandler(this.filesCopiedCaptionLabel_Click);
            // 
            // statusLabel
            // 
            this.statusLabel.AutoSize = true;
            this.statusLabel.Location = new System.Drawing.Point(128, 17);
            this.statusLabel.Margin = new System.Windows.Forms.Padding(3);
            this.statusLabel.Name = "statusLabel";
            this.statusLabel.Size = new System.Drawing.Size(52, 13);
            this.statusLabel.TabIndex = 3;
            this.statusLabel.Text = "Initializing";
            // 
            // filesCopiedLabel
            // 
            this.filesCopiedLabel.AutoSize = true;
            this.filesCopiedLabel.Location = new System.Drawing.Point(128, 54);
            this.filesCopiedLabel.Margin = new System.Windows.Forms.Padding(3);
            this.filesCopiedLabel.Name = "filesCopiedLabel";
            this.filesCopiedLabel.Size = new System.Drawing.Size(67, 13);
            this.filesCopiedLabel.TabIndex = 4;
            this.filesCopiedLabel.Text = "0 files [0 GB]";
            // 
            // filesFoundLabel
            // 
            this.filesFoundLabel.AutoSize = true;
            this.filesFoundLabel.Location = new System.Drawing.Point(128, 35);
            this.filesFoundLabel.Margin = new System.Windows.Forms.Padding(3);
            this.filesFoundLabel.Name = "filesFoundLabel";
            this.filesFoundLabel.Size = new System.Drawing.Size(67, 13);
            this.filesFoundLabel.TabIndex = 6;
            this.filesFoundLabel.Text = "0 files [0 GB]";
            // 
            // filesFoundCaptionLabel
            // 
            this.filesFoundCaptionLabel.AutoSize = true;
            this.filesFoundCaptionLabel.Location = new System.Drawing.Point(12, 35);
            this.filesFoundCaptionLabel.Name = "filesFoundCaptionLabel";
            this.filesFoundCaptionLabel.Size = new System.Drawing.Size(55, 13);
            this.filesFoundCaptionLabel.TabIndex = 9;
            this.filesFoundCaptionLabel.Text = "Total Files";
            // 
            // excludedByDateLabel
            // 
            this.excludedByDateLabel.AutoSize = true;
            this.excludedByDateLabel.Location = new System.Drawing.Point(128, 73);
            this.excludedByDateLabel.Margin = new System.Windows.Forms.Padding(3);
            this.excludedByDateLabel.Name = "excludedByDateLabel";
            this.excludedByDateLabel.Size = new System.Drawing.Size(67, 13);
            this.excludedByDateLabel.TabIndex = 15;
            this.excludedByDateLabel.Text = "0 files [0 GB]";
            // 
            // excludeDateCaption
            // 
            this.excludeDateCaption.AutoSize = true;
            this.excludeDateCaption.Location = new System.Drawing.Point(12, 73);
            this.excludeDateCaption.Name = "excludeDateCaption";
            this.excludeDateCaption.Size = new System.Drawing.Size(92, 13);
            this.excludeDateCaption.TabIndex = 14;
            this.excludeDateCaption.Text = "Excluded by date:";
            // 
            // excludedByExtensionLabel
            // 
            this.excludedByExtensionLabel.AutoSize = true;
            this.excludedByExtensionLabel.Location = new System.Drawing.Point(128, 92);
            this.excludedByExtensionLabel.Margin = new System.Windows.Forms.Padding(3);
            this.excludedByExtensionLabel.Name = "excludedByExtensionLabel";
            this.excludedByExtensionLabel.Size = new System.Drawing.Size(67, 13);
            this.excludedByExtensionLabel.TabIndex = 17;
            this.excludedByExtensionLabel.Text = "0 files [0 GB]";
            // 
            // excludeExtCaption
            // 
            this.excludeExtCaption.AutoSize = true;
            this.excludeExtCaption.Location = new System.Drawing.Point(12, 92);
            this.excludeExtCaption.Name = "excludeExtCaption";
            this.excludeExtCaption.Size = new System.Drawing.Size(113, 13);
            this.excludeExtCaption.TabIndex = 16;
            this.excludeExtCaption.Text = "Excluded by extension";
            // 
            // saveStatsButton
            // 
            this.saveStatsButton.Location = new System.Drawing.Point(274, 17);
            this.saveStatsButton.Name = "saveStatsButton";
            this.saveStatsButton.Size = new System.Drawing.Size(75, 23);
            this.saveStatsButton.TabIndex = 18;
            this.saveStatsButton.Text = "Save Stats";
            this.saveStatsButton.UseVisualStyleBackColor = true;
            this.saveStatsButton.Click += new System.EventHandler(this.saveStatsButton_Click);
            // 
            // copyStatsButton
            // 
            this.copyStatsButton.Location = new System.Drawing.Point(274, 44);
            this.copyStatsButton.Name = "copyStatsButton";
            this.copyStatsButton.Size = new System.Drawing.Size(75, 23);
            this.copyStatsButton.TabIndex = 19;
            this.copyStatsButton.Text = "Copy Stats";
            this.copyStatsButton.UseVisualStyleBackColor = true;
            this.copyStatsButton.Click += new System.EventHandler(this.copyStatsButton_Click);
            // 
            // saveFileDialog1
            // 
            this.saveFileDialog1.DefaultExt = "txt";
            this.saveFileDialog1.Filter = "Text File|*.txt|All Files|*";
            // 
            // ProgressForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(361, 167);
            this.Controls.Add(this.copyStatsButton);
            this.Controls.Add(this.saveStatsButton);
            this.Controls.Add(this.excludedByExtensionLabel);
            this.Controls.Add(this.excludeExtCaption);
            this.Controls.Add(this.excludedByDateLabel);
            this.Controls.Add(this.excludeDateCaption);
            this.Controls.Add(this.filesFoundCaptionLabel);
            this.Controls.Add(this.filesFoundLabel);
            this.Controls.Add(this.filesCopiedLabel);
            this.Controls.Add(this.statusLabel);
            this.Controls.Add(this.filesCopiedCaptionLabel);
            this.Controls.Add(this.cancelButton);
            this.Controls.Add(this.statusCaptionLabel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.Name = "ProgressForm";
            this.ShowIcon = false;
            this.Text = "Copy Progress";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.ProgressForm_FormClosing);
            this.Load += new System.EventHandler(this.ProgressForm_Load);
            this.Shown += new System.EventHandler(this.ProgressForm_Shown);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        internal System.Windows.Forms.Button cancelButton;
        private System.Windows.Forms.Label statusCaptionLabel;
        private System.Windows.Forms.Label filesCopiedCaptionLabel;
        private System.Windows.Forms.Label statusLabel;
        private System.Windows.Forms.Label filesCopiedLabel;
        private System.Windows.Forms.Label filesFoundLabel;
        private System.Windows.Forms.Label filesFoundCaptionLabel;
        private System.Windows.Forms.Label excludedByDateLabel;
        private System.Windows.Forms.Label excludeDateCaption;
        private System.Windows.Forms.Label excludedByExtensionLabel;
        private System.Windows.Forms.Label excludeExtCaption;
        private System.Windows.Forms.Button saveStatsButton;
        private System.Windows.Forms.Button copyStatsButton;
        private System.Windows.Forms.SaveFileDialog saveFileDialog1;
    }
}
