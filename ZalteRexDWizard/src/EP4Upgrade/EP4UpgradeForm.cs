/*
 * Modal log window for a long job that runs on another thread. One lazily created instance is
 * shared. The worker calls AddMessage and SetProgress, which store their arguments in fields and
 * Invoke a delegate, so every control update runs on the form's thread. Warnings and errors are
 * also collected separately. When the worker calls CompletionHold, the form either closes after a
 * one-second pause or, if any were collected, replaces the log with just those messages and shows
 * the warning banner until the user presses Done. Save Log writes the full log text to a file the
 * user picks.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ZalteRex.DWizard.EP4Upgrade
{
    /// <summary>
    /// Provides an interface for displaying process running information
    /// </summary>
    public class EP4UpgradeForm : Form
    {
        /// <summary>
        /// Permits to display different types of messages on log box
        /// </summary>
        public enum MessageType
        {
            Information, Warning, Error
        }

        /// <summary>
        /// Backing field for Instance; nothing here resets it.
        /// </summary>
        private static EP4UpgradeForm instance = null;
        /// <summary>
        /// Holds each Warning or Error text with its type prefix; whether it is empty decides in
        /// CompletionHold if the dialog closes by itself.
        /// </summary>
        private List<string> importantMessages = new List<string>();
        /// <summary>
        /// Read by the delegates that AddMessage and SetProgress pass to Invoke; each method sets
        /// them just before its Invoke call.
        /// </summary>
        private string tempText;
        private int tempMax;
        private int tempCurrent;

        private const UInt32 EM_SCROLLCARET = 0x00B7;

        /// <summary>
        /// Win32 SendMessage, used by AddMessage to scroll the log box after each entry.
        /// </summary>
        [DllImport("User32.dll", EntryPoint = "SendMessage", CharSet = CharSet.Auto)]
        private static extern IntPtr SendMessage(IntPtr hWnd, UInt32 Msg, IntPtr wParam, IntPtr lParam);

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private Panel progressPanel;
        private Button doneBtn;
        private Panel warningPanel;
        private Label label1;
        private TextBox logBox;
        private Button saveBtn;
        private ProgressBar progressBar;
        private SaveFileDialog LogSaveDialog;

        /// <summary>
        /// Initializes a new instance of the <see cref="EP4UpgradeForm"/> class.
        /// </summary>
        public EP4UpgradeForm()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Gets the instance of this form
        /// </summary>
        /// <value>The instance.</value>
        public static EP4UpgradeForm Instance
        {
            get
            {
                // Created on the first read; every later read returns that same form.
                if (instance == null)
                {
                    instance = new EP4UpgradeForm();
                }
                return instance;
            }
        }

        /// <summary>
        /// Completions the hold.
        /// </summary>
        public void CompletionHold()
        {
            // Any collected Warning or Error keeps the dialog open; otherwise it sets DialogResult
            // itself, which ends ShowDialog.
            if (importantMessages.Count != 0)
            {
                progressBar.Visible = false;
                // Replaces the running log, so two warnings "a" and "b" show as "Warning:a", a
                // blank line, then "Warning:b".
                logBox.Text = string.Join("\r\n\r\n", importantMessages.ToArray());
                logBox.ScrollBars = ScrollBars.Vertical;
                progressBar.Visible = false;
                warningPanel.Visible = true;
            }
            else
            {
                // suspend before close
                System.Threading.Thread.Sleep(1000);
                // close
                DialogResult = DialogResult.OK;
            }
        }

        /// <summary>
        /// Adds the message to be displayed on log box
        /// </summary>
        /// <param name="type">The type.</param>
        /// <param name="text">The text.</param>
        public void AddMessage(MessageType type, string text)
        {
            // Stored in a field that the delegate below reads when it runs on the form's thread.
            tempText = text;
            MethodInvoker d = delegate
            {
                // Each entry is followed by a blank line, matching the separator CompletionHold
                // uses.
                logBox.Text += string.Format("{0}\r\n\r\n", tempText);

                //scroll it automatically
                IntPtr wp = new IntPtr(7);
                IntPtr lp = new IntPtr(0);
                // Sent right after the text grows so the box follows the newest entry.
                SendMessage(logBox.Handle, 0x0115, wp, lp);

                // show important 
                if (type == MessageType.Error || type == MessageType.Warning)
                {
                    // No space after the colon, so AddMessage(Warning, "x") stores "Warning:x".
                    importantMessages.Add(String.Format("{0}:{1}", type == MessageType.Error ? "Error" : "Warning", tempText));
                }
            };

            // shoot the invoker on form 
            this.Invoke(d);
        }

        /// <summary>
        /// Sets the progress on progress bar
        /// </summary>
        /// <param name="max">The max.</param>
        /// <param name="current">The current.</param>
        public void SetProgress(int max, int current)
        {
            // Same staging pattern as AddMessage: the fields are read later by the delegate on the
            // form's thread.
            tempMax = max;
            tempCurrent = current;
            MethodInvoker d = new MethodInvoker(delegate
            {
                // Maximum is assigned before Value so the new value is checked against the new
                // range; ProgressBar throws if Value falls outside Minimum to Maximum.
                progressBar.Minimum = 0;
                progressBar.Maximum = tempMax;
                progressBar.Value = tempCurrent;
            } );
            // shoot the invoker on form 
            this.Invoke(d);
        }

        private void saveBtn_Click(object sender, EventArgs e)
        {
            // Passing this makes the save dialog modal to the log window.
            if (LogSaveDialog.ShowDialog(this) == DialogResult.OK)
            {
                // StreamWriter creates or overwrites the chosen file, and the using block flushes
                // and closes it.
                using (TextWriter log = new StreamWriter(LogSaveDialog.FileName))
                {
                    log.Write(logBox.Text);
                }
            }
        }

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
        
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            progressPanel = new Panel();
            progressBar = new ProgressBar();
            saveBtn = new Button();
            doneBtn = new Button();
            warningPanel = new Panel();
            label1 = new Label();
            logBox = new TextBox();
            LogSaveDialog = new SaveFileDialog();
            progressPanel.SuspendLayout();
            warningPanel.SuspendLayout();
            SuspendLayout();
            // 
            // progressPanel
            // 
            progressPanel.Controls.Add(progressBar);
            progressPanel.Controls.Add(saveBtn);
            progressPanel.Controls.Add(doneBtn);
            progressPanel.Dock = DockStyle.Bottom;
            progressPanel.Location = new Point(0, 159);
            progressPanel.Name = "progressPanel";
            progressPanel.Size = new Size(653, 35);
            progressPanel.TabIndex = 0;
            // 
            // progressBar
            // 
            progressBar.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            progressBar.Location = new Point(3, 6);
            progressBar.Name = "progressBar";
            progressBar.Size = new Size(647, 23);
            progressBar.Style = ProgressBarStyle.Continuous;
            progressBar.TabIndex = 3;
            // 
            // saveBtn
            // 
            saveBtn.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            saveBtn.Location = new Point(475, 6);
            saveBtn.Name = "saveBtn";
            saveBtn.Size = new Size(94, 23);
            saveBtn.TabIndex = 0;
            saveBtn.Text = "Save Log";
            saveBtn.UseVisualStyleBackColor = true;
            saveBtn.Click += new EventHandler(saveBtn_Click);
            // 
            // doneBtn
            // 
            doneBtn.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            doneBtn.DialogResult = DialogResult.OK;
            doneBtn.Location = new Point(575, 6);
            doneBtn.Name = "doneBtn";
            doneBtn.Size = new Size(75, 23);
            doneBtn.TabIndex = 1;
            doneBtn.Text = "Done";
            doneBtn.UseVisualStyleBackColor = true;
            // 
            // warningPanel
            // 
            warningPanel.Controls.Add(label1);
            warningPanel.Dock = DockStyle.Top;
            warningPanel.Location = new Point(0, 0);
            warningPanel.Name = "warningPanel";
            warningPanel.Size = new Size(653, 58);
            warningPanel.TabIndex = 3;
            warningPanel.Visible = false;
            // 
            // label1
            // 
            label1.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            label1.AutoEllipsis = true;
            label1.Location = new Point(12, 9);
            label1.Name = "label1";
            label1.Size = new Size(629, 48);
            label1.TabIndex = 3;
            label1.Text = "There are events requiring your attention occurred when upgrading from previous ZalteRex .NET version. Please review the log. Contact support if something is not acceptable for you.";
            // 
            // logBox
            // 
            logBox.BackColor = SystemColors.Window;
            logBox.Dock = DockStyle.Fill;
            logBox.Location = new Point(0, 58);
            logBox.Multiline = true;
            logBox.Name = "logBox";
            logBox.ReadOnly = true;
            logBox.Size = new Size(653, 101);
            logBox.TabIndex = 4;
            // 
            // LogSaveDialog
            // 
            LogSaveDialog.Filter = "Log file (*.log)|*.log";
            // 
            // EP4UpgradeForm
            // 
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(653, 194);
            Controls.Add(logBox);
            Controls.Add(warningPanel);
            Controls.Add(progressPanel);
            Name = "EP4UpgradeForm";
            StartPosition = FormStartPosition.CenterParent;
            Text = "Database import";
            progressPanel.ResumeLayout(false);
            warningPanel.ResumeLayout(false);
            ResumeLayout(false);
            PerformLayout();

        }
    }
}
