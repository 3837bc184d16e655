/*
 * Shows live copy progress from a Copier.operationTracker and also serves as the cancel control.
 * The caller polls updateFromTracker, which reads counts and status from the tracker and writes
 * tracker.cancel back from the cancel button's state. Disabling that button, or disposing the
 * form, is how a cancel request reaches the tracker. Closing the window before completion is
 * always refused and becomes a cancel request or, while already canceling, an optional forced
 * exit. Label stats can be saved to a text file or copied to the clipboard.
 */
using System;
using System.Text;
using System.Windows.Forms;
using System.IO;
using System.Threading;
using System.Collections.Concurrent;

namespace CopyFiles
{
    public partial class ProgressForm : Form
    {
        /// <summary>
        /// Latest tracker.isComplete; decides whether the button and window closing mean cancel or
        /// close.
        /// </summary>
        private bool complete;
        private string lastStatus = "";
        /// <summary>
        /// Dot animation: counter cycles 1 to 3, advancing at most once per 250 ms, and lastStatus
        /// holds the undecorated status being padded.
        /// </summary>
        private int counter = 0;
        private DateTime lastCounterIncrease = DateTime.MinValue;
        /// <summary>
        /// Signaled once when the window is first shown, so another thread can wait for it; nothing
        /// here resets it.
        /// </summary>
        public ManualResetEvent ShownTracker = new ManualResetEvent(false);
        public ProgressForm(){ InitializeComponent(); }
        public void updateFromTracker(Copier.operationTracker tracker)
        {
            complete = tracker.isComplete;
            // Before completion the tracker's cancel flag mirrors the UI and becomes true once the
            // button is disabled or the form is disposed; after completion the button turns into
            // OK.
            if (!complete) { tracker.cancel = !cancelButton.Enabled || IsDisposed; }
            else
                cancelButton.Text = "OK";
            string newStatus = tracker.status;

            if (tracker.cancel && !complete)
                newStatus = "Canceling";
            else if (tracker.isComplete) statusLabel.Text = "Copy Complete";
            // An unchanged status gets animated dots: Copying (7 chars) with counter 2 pads to 9
            // chars, giving Copying.. . A new status resets the counter and is shown plain.
            if (lastStatus == newStatus)
            {
                if ((DateTime.Now - lastCounterIncrease).TotalMilliseconds > 250)
                {
                    counter++;
                    if (counter > 3) counter = 1;
                    lastCounterIncrease = DateTime.Now;
                }
                if (lastStatus == null) lastStatus = "";
                // Once the copy is complete, the label keeps Copy Complete and is no longer
                // overwritten.
                if (!tracker.isComplete)
                    statusLabel.Text = newStatus.PadRight(lastStatus.Length + counter, '.');
            }
            else
            {
                counter = 0;
                if (!tracker.isComplete)
                    statusLabel.Text = newStatus;
                lastStatus = newStatus;
            }

            // Byte totals are shown in GB as bytes / 1024^3 in decimal, rounded to 5 places; for
            // example, 1,610,612,736 bytes shows as 1.5.
            filesCopiedLabel.Text = tracker.filesCopied + " files [ " + Math.Round(((decimal)tracker.bytesCopied / 1024 / 1024 / 1024), 5) + " GB ]";
            filesFoundLabel.Text = tracker.filesFoundCount + " files [ " + Math.Round(((decimal)tracker.filesFoundSize / 1024 / 1024 / 1024), 5) + " GB ]";
            // N/A appears only when no date filter is on and nothing was excluded by date; the
            // extension row below follows the same rule.
            if (!tracker.useDateFilter && tracker.excludedByDateFilter == 0)
                excludedByDateLabel.Text = "N/A";
            else
                excludedByDateLabel.Text = tracker.excludedByDateFilter + " files [ " + Math.Round(((decimal)tracker.excludedByDateFilterSize / 1024 / 1024 / 1024), 5) + " GB ]";

            if (tracker.excludeFileExtensions.Length == 0 && tracker.excludedByExtensionExclusionFilter == 0)
                excludedByExtensionLabel.Text = "N/A";
            else
                excludedByExtensionLabel.Text = tracker.excludedByExtensionExclusionFilter + " files [ " + Math.Round(((decimal)tracker.excludedByExtensionExclusionFilterSize / 1024 / 1024 / 1024), 5) + " GB ]";
        }
        /// <summary>
        /// Disabling the button is the cancel request that the next updateFromTracker picks up;
        /// after completion the same button, now OK, closes the form.
        /// </summary>
        private void cancelButton_Click(object sender, EventArgs e)
        {
            cancelButton.Enabled = false;
            if (complete)
            {
                this.DialogResult = DialogResult.OK;
                Close();
            }
        }

        private void ProgressForm_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Before completion the close is refused. A confirmed first close becomes a cancel
            // request, and a confirmed close while already canceling ends the process at once.
            if (!complete)
            {
                if (cancelButton.Enabled)
                {
                    if (e.CloseReason == CloseReason.UserClosing && MessageBox.Show(this, "Closing this window will cancel the copy operation, proceed?", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) == DialogResult.Yes)
                    {
                        cancelButton.Enabled = false;
                    }
                }
                else
                {
                    if (e.CloseReason == CloseReason.UserClosing && MessageBox.Show(this, "The current operation is already being canceled, would you like to forcefully exit the application?", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) == DialogResult.Yes)
                        Environment.Exit(0);
                }

                e.Cancel = true;
            }
        }

        private void ProgressForm_Load(object sender, EventArgs e)
        {
            Show();
        }

        private void filesCopiedCaptionLabel_Click(object sender, EventArgs e)
        {

        }

        private void ProgressForm_Shown(object sender, EventArgs e)
        {
            ShownTracker.Set();
        }

        /// <summary>
        /// Builds one tab-separated caption and value line per statistic, four lines in all, from
        /// the labels as last displayed.
        /// </summary>
        private string captureStats()
        {
            StringBuilder sb = new StringBuilder();
            sb.AppendFormat("{0}\t{1}{2}", filesFoundCaptionLabel.Text, filesFoundLabel.Text, Environment.NewLine);
            sb.AppendFormat("{0}\t{1}{2}", filesCopiedCaptionLabel.Text, filesCopiedLabel.Text, Environment.NewLine);
            sb.AppendFormat("{0}\t{1}{2}", excludeDateCaption.Text, excludedByDateLabel.Text, Environment.NewLine);
            sb.AppendFormat("{0}\t{1}{2}", excludeExtCaption.Text, excludedByExtensionLabel.Text, Environment.NewLine);
            return sb.ToString();
        }

        private void saveStatsButton_Click(object sender, EventArgs e)
        {
            if (saveFileDialog1.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                File.WriteAllText(saveFileDialog1.FileName, captureStats());
            }
        }

        private void copyStatsButton_Click(object sender, EventArgs e)
        { 
            // Clipboard access needs an STA thread; this handler runs on the thread that pumps the
            // form, which Main marks STAThread.
            Clipboard.SetText(captureStats());
        }
    }
}
