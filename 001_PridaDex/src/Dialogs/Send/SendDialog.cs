/*
 * Small progress form with a status label and a progress bar, updated from other threads through
 * onStatusChanged and onDataSent, which repost themselves to the form's thread with BeginInvoke.
 * The user cannot close it; closeDialog sets canClose before calling Close, since a programmatic
 * Close is also reported as UserClosing.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using PridaDex.Dialogs.Main;


namespace PridaDex.Dialogs.Send
{
    /// <summary>
    /// Summary description for SendDialog.
    /// </summary>
    public class SendDialog : Form
    {
        #region private members

        /// <summary>
        /// False until closeDialog runs; FormClosing uses it to block user closes.
        /// </summary>
        private bool canClose;
        private ExceptionData exceptData;

        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.ProgressBar SendProgress;
        private System.Windows.Forms.Label Status;

        private System.ComponentModel.IContainer components = null;

        #endregion;

        #region Public Calls
        public SendDialog()
        {
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            Application.DoEvents();
        }

        public SendDialog(ExceptionData exceptData)
        {
            this.exceptData = exceptData;
            //
            // Required for Windows Form Designer support
            //
            InitializeComponent();
            Application.DoEvents();
        }
        #endregion;

        #region Public properties

        #endregion;

        #region Private Calls
        private void SendDialog_Load(object sender, EventArgs e)
        {
            ((Bitmap)pictureBox1.Image).MakeTransparent(Color.FromArgb(240, 240, 240));
            Text = exceptData.InData.Options.GetCustomText(MessageType.mtSendDialog_Caption);
        }

        private void SendDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing)
                e.Cancel = !canClose;
            else
                e.Cancel = false;
        }

        public delegate void OnStatusChanged_Delegate(object sender, StatusChangedEventArgs e);

        public void onStatusChanged(object sender, StatusChangedEventArgs e)
        {
            // Calls made before the handle exists are dropped, since BeginInvoke needs a handle.
            if (!IsHandleCreated) return;

            if (!InvokeRequired)
            {
                Status.Text = e.Status;
            }
            else
            {
                BeginInvoke(new OnStatusChanged_Delegate(onStatusChanged), new[] { sender, e });
            }
        }

        public delegate void OnDataSent_Delegate(object sender, ProgressBarEventArgs e);

        public void onDataSent(object sender, ProgressBarEventArgs e)
        {
            if (!IsHandleCreated) return;

            if (!InvokeRequired)
            {
                // A 0 percent update resets the range to 0 to 100, the scale of SetSendState's
                // percentages.
                if (e.Percentage == 0)
                {
                    SendProgress.Minimum = 0;
                    SendProgress.Maximum = 100;
                }

                SendProgress.Value = e.Percentage;
            }
            else
            {
                BeginInvoke(new OnDataSent_Delegate(onDataSent), new[] { sender, e });
            }
        }

        /// <summary>
        /// Does nothing until the handle exists.
        /// </summary>
        public void closeDialog()
        {
            if (!IsHandleCreated) return;

            canClose = true;
            Close();
        }

        #endregion;

        #region Windows Form Designer generated code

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
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.SendProgress = new System.Windows.Forms.ProgressBar();
            this.Status = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = PridaDex.Properties.Resources.email_icon;
            this.pictureBox1.Location = new System.Drawing.Point(8, 7);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(40, 40);
            this.pictureBox1.TabIndex = 0;
            this.pictureBox1.TabStop = false;
            // 
            // SendProgress
            // 
            this.SendProgress.Location = new System.Drawing.Point(64, 29);
            this.SendProgress.Name = "SendProgress";
            this.SendProgress.Size = new System.Drawing.Size(223, 16);
            this.SendProgress.TabIndex = 1;
            // 
            // Status
            // 
            this.Status.AutoSize = true;
            this.Status.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Status.Location = new System.Drawing.Point(62, 13);
            this.Status.Margin = new System.Windows.Forms.Padding(0);
            this.Status.Name = "Status";
            this.Status.Size = new System.Drawing.Size(38, 13);
            this.Status.TabIndex = 2;
            this.Status.Text = "Status";
            // 
            // SendDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(306, 58);
            this.ControlBox = false;
            this.Controls.Add(this.Status);
            this.Controls.Add(this.SendProgress);
            this.Controls.Add(this.pictureBox1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MaximumSize = new System.Drawing.Size(312, 90);
            this.MinimizeBox = false;
            this.MinimumSize = new System.Drawing.Size(312, 90);
            this.Name = "SendDialog";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "EmailSendDialogBase";
            this.Load += new System.EventHandler(this.SendDialog_Load);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.SendDialog_FormClosing);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
    }
}
