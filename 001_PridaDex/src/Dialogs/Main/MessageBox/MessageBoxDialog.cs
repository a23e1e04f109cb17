/*
 * Shows a compact error message box with an icon, the error text and buttons. Its checkboxes cover
 * sending the report, attaching a screenshot and copying to the clipboard. The ExceptionData
 * constructor stores the report and runs UpdateLayout. Load then fills in the captions and shows
 * or hides options from the report's options. OK records the checkbox choices, may ask for steps
 * to reproduce, and sends the report. Restart records the choices plus the configured terminate or
 * restart operation without sending. Details closes the form with Cancel. The message area grows
 * the form to fit its text.
 */
namespace PridaDex.Dialogs.Main.MessageBox
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;
    public class MessageBoxDialog : BaseDialog
    {
        private PictureBox ErrorImage;
        private RichTextBox ErrorMessageTop;
        private Panel BottomPanel;
        private CheckBox CopyToClipboard;
        private CheckBox SendErrorReportAttachScreenshot;
        private CheckBox SendErrorReport;
        private Button OK;
        private Button Help;
        private Button Restart;
        private Button Details;
        private LinkLabel SupportURL;
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        public MessageBoxDialog()
        {
            InitializeComponent();
        }

        /// <summary>
        /// ExceptData has to be set before UpdateLayout, because layout reads captions and options
        /// from it.
        /// </summary>
        public MessageBoxDialog(ExceptionData exceptData)
            : this()
        {
            this.ExceptData = exceptData;
            UpdateLayout();
        }

        public Button _Help
        {
            get { return Help; }
            set { Help = value; }
        }

        public Button __OK
        {
            get { return OK; }
            set { OK = value; }
        }

        public Button __Restart
        {
            get { return Restart; }
            set { Restart = value; }
        }

        /// <summary>
        /// The setter also enables the screenshot box only while sending is checked, matching the
        /// CheckedChanged handler.
        /// </summary>
        public bool CheckBox_SendChecked
        {
            get { return SendErrorReport.Checked; }
            set
            {
                SendErrorReport.Checked = value;
                SendErrorReportAttachScreenshot.Enabled = SendErrorReport.Checked;
            }
        }

        public bool CheckBox_AttachScreenshotChecked
        {
            get { return SendErrorReportAttachScreenshot.Checked; }
            set { SendErrorReportAttachScreenshot.Checked = value; }
        }

        public bool CheckBox_CopyToClipboardChecked
        {
            get { return CopyToClipboard.Checked; }
            set { CopyToClipboard.Checked = value; }
        }

        /// <summary>
        /// Sets the caption and message, then passes each optional control to its Arrange helper.
        /// The screenshot box is handled in both the send step and the screenshot step.
        /// </summary>
        public void UpdateLayout()
        {
            this.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_Caption);
            ErrorMessageTop.Text = ExceptData.InData.ErrorMessage;

            ArrangeRestartControl(Restart);
            ArrangeHelpControl(Help);
            ArrangeSupportControl(SupportURL);
            ArrangeCopyControl(CopyToClipboard);
            ArrangeSendControl(SendErrorReport, SendErrorReportAttachScreenshot);
            ArrangeScreenshotControl(SendErrorReportAttachScreenshot);
        }

        private void MessageBoxDialog_Load(object sender, EventArgs e)
        {
            //Setup the images...
            ((Bitmap)ErrorImage.Image).MakeTransparent(Color.FromArgb(255, 251, 82));

            // The whole text is selected only so that centre alignment applies to every paragraph.
            ErrorMessageTop.SelectionStart = 0;
            ErrorMessageTop.SelectionLength = ErrorMessageTop.Text.Length;
            ErrorMessageTop.SelectionAlignment = HorizontalAlignment.Center;

            this.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_Caption);
            if (ExceptData.InData.Options.TerminateBtnOperation == TerminateBtnOperation.tbRestart)
                Restart.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_RestartButtonCaption);
            else
                Restart.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_TerminateButtonCaption);
            // When Restart is hidden, Help moves into its slot so no gap is left.
            if (!Restart.Visible)
                Help.Left = Restart.Left;
            Help.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_CustomButtonCaption);
            OK.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_OKButtonCaption);
            Details.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_DetailsButtonCaption) + " >>";

            SendErrorReport.Visible = IsSendOptionShowed();
            SendErrorReport.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_SendMessage);

            SendErrorReportAttachScreenshot.Visible = IsSendScreenshotOptionShowed();
            SendErrorReportAttachScreenshot.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_ScreenshotMessage);

            CopyToClipboard.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_CopyMessage);

            // Neither the screenshot box nor the support link sits on the bottom row in this case,
            // so the panel shrinks by one checkbox height.
            if (!IsSendScreenshotOptionShowed() & string.IsNullOrEmpty(ExceptData.InData.Options.SupportURL))
                BottomPanel.Height -= SendErrorReportAttachScreenshot.Height;
        }

        private void Details_Click(object sender, EventArgs e)
        {
            // The form is hidden first and closes with Cancel, which tells the caller that details
            // were requested rather than OK.
            this.Visible = false;
            DialogResult = DialogResult.Cancel;
            this.Close();
        }

        private void OK_Click(object sender, EventArgs e)
        {
            // Hiding first lets the reproduce-steps dialog appear on its own.
            this.Hide();

            // The choices are stored on the same ExceptData before RunSend receives it.
            ExceptData.OutData.CopyToClipboard = CopyToClipboard.Checked;
            ExceptData.OutData.SendError = SendErrorReport.Checked;
            ExceptData.OutData.SendScreenshot = SendErrorReportAttachScreenshot.Checked;

            if ((ExceptData.InData.Options.LogOptions & LogOptions.loReproduceSteps) != 0)
            {
                RequestDialog dialog = new RequestDialog(ExceptData.InData.Options.GetCustomText(MessageType.mtReproduceDialog_Caption),
                    ExceptData.InData.Options.GetCustomText(MessageType.mtReproduceDialog_Request),
                    ExceptData.InData.Options.GetCustomText(MessageType.mtReproduceDialog_OKButtonCaption));

                dialog.ShowDialog();
                ExceptData.OutData.ReproduceText = dialog.ReproduceText;
                dialog.Dispose();
            }

            DialogLauncher.RunSend(ExceptData);
            this.Close();
        }

        /// <summary>
        /// Nothing is sent here. The terminate or restart choice stays in OutData for
        /// ManageFilterRestart, which acts on any value other than tbNone.
        /// </summary>
        private void Restart_Click(object sender, EventArgs e)
        {
            ExceptData.OutData.CopyToClipboard = CopyToClipboard.Checked;
            ExceptData.OutData.SendError = SendErrorReport.Checked;
            ExceptData.OutData.SendScreenshot = SendErrorReportAttachScreenshot.Checked;

            ExceptData.OutData.TerminateOrRestart = ExceptData.InData.Options.TerminateBtnOperation;

            this.Close();
        }

        /// <summary>
        /// The box is resized to its content height, but the form only ever grows. For example,
        /// going from 38 to 52 pixels adds 14 to the form, while going from 38 to 30 shrinks the
        /// box and leaves the form as it is.
        /// </summary>
        private void ErrorMessageTop_ContentsResized(object sender, ContentsResizedEventArgs e)
        {
            int base_height = ((RichTextBox)sender).Height;
            int needed_height = e.NewRectangle.Height;

            ((RichTextBox)sender).Height = needed_height;

            // Determine if the window is larger than before and then only
            // resize it if needed.
            int dif = needed_height - base_height;
            if (dif > 0)
                this.Height += dif;
        }

        private void SendErrorReport_CheckedChanged(object sender, EventArgs e)
        {
            SendErrorReportAttachScreenshot.Enabled = SendErrorReport.Checked;
        }

        private void Help_Click(object sender, EventArgs e)
        {
            // The dialog closes only when the custom-button notify returns true; otherwise it
            // stays open.
            if (ExceptionHandler.CallCustomButtonClickNotify())
                this.Close();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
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
        /// This method is required by the Windows Form Designer.
        /// Do not modify the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.ErrorImage = new System.Windows.Forms.PictureBox();
            this.ErrorMessageTop = new System.Windows.Forms.RichTextBox();
            this.BottomPanel = new System.Windows.Forms.Panel();
            this.CopyToClipboard = new System.Windows.Forms.CheckBox();
            this.SendErrorReportAttachScreenshot = new System.Windows.Forms.CheckBox();
            this.SendErrorReport = new System.Windows.Forms.CheckBox();
            this.OK = new System.Windows.Forms.Button();
            this.Help = new System.Windows.Forms.Button();
            this.Restart = new System.Windows.Forms.Button();
            this.Details = new System.Windows.Forms.Button();
            this.SupportURL = new System.Windows.Forms.LinkLabel();
            ((System.ComponentModel.ISupportInitialize)(this.ErrorImage)).BeginInit();
            this.BottomPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // ErrorImage
            // 
            this.ErrorImage.Image = PridaDex.Properties.Resources.Error;
            this.ErrorImage.Location = new System.Drawing.Point(5, 5);
            this.ErrorImage.Name = "ErrorImage";
            this.ErrorImage.Size = new System.Drawing.Size(32, 32);
            this.ErrorImage.TabIndex = 15;
            this.ErrorImage.TabStop = false;
            // 
            // ErrorMessageTop
            // 
            this.ErrorMessageTop.Anchor = ((AnchorStyles)((((AnchorStyles.Top | AnchorStyles.Bottom) 
            | AnchorStyles.Left) 
            | AnchorStyles.Right)));
            this.ErrorMessageTop.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.ErrorMessageTop.Location = new System.Drawing.Point(43, 5);
            this.ErrorMessageTop.Name = "ErrorMessageTop";
            this.ErrorMessageTop.ReadOnly = true;
            this.ErrorMessageTop.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None;
            this.ErrorMessageTop.Size = new System.Drawing.Size(287, 38);
            this.ErrorMessageTop.TabIndex = 16;
            this.ErrorMessageTop.TabStop = false;
            this.ErrorMessageTop.Text = "An error occurred during program execution.\n Please read the following informa" +
                "tion for further details.";
            this.ErrorMessageTop.ContentsResized += new ContentsResizedEventHandler(this.ErrorMessageTop_ContentsResized);
            // 
            // BottomPanel
            // 
            this.BottomPanel.Controls.Add(this.CopyToClipboard);
            this.BottomPanel.Controls.Add(this.SendErrorReportAttachScreenshot);
            this.BottomPanel.Controls.Add(this.SendErrorReport);
            this.BottomPanel.Controls.Add(this.OK);
            this.BottomPanel.Controls.Add(this.Help);
            this.BottomPanel.Controls.Add(this.Restart);
            this.BottomPanel.Controls.Add(this.Details);
            this.BottomPanel.Controls.Add(this.SupportURL);
            this.BottomPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.BottomPanel.Location = new System.Drawing.Point(0, 49);
            this.BottomPanel.Name = "BottomPanel";
            this.BottomPanel.Size = new System.Drawing.Size(338, 75);
            this.BottomPanel.TabIndex = 17;
            // 
            // CopyToClipboard
            // 
            this.CopyToClipboard.Anchor = ((AnchorStyles)((AnchorStyles.Top | AnchorStyles.Right)));
            this.CopyToClipboard.AutoSize = true;
            this.CopyToClipboard.CheckAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.CopyToClipboard.Location = new System.Drawing.Point(219, 37);
            this.CopyToClipboard.Name = "CopyToClipboard";
            this.CopyToClipboard.Size = new System.Drawing.Size(112, 17);
            this.CopyToClipboard.TabIndex = 35;
            this.CopyToClipboard.Text = "&Copy to Clipboard";
            this.CopyToClipboard.UseVisualStyleBackColor = true;
            // 
            // SendErrorReportAttachScreenshot
            // 
            this.SendErrorReportAttachScreenshot.AutoSize = true;
            this.SendErrorReportAttachScreenshot.Location = new System.Drawing.Point(26, 55);
            this.SendErrorReportAttachScreenshot.Name = "SendErrorReportAttachScreenshot";
            this.SendErrorReportAttachScreenshot.Size = new System.Drawing.Size(157, 17);
            this.SendErrorReportAttachScreenshot.TabIndex = 34;
            this.SendErrorReportAttachScreenshot.Text = "&Attach a Screenshot Image";
            this.SendErrorReportAttachScreenshot.UseVisualStyleBackColor = true;
            // 
            // SendErrorReport
            // 
            this.SendErrorReport.AutoSize = true;
            this.SendErrorReport.Location = new System.Drawing.Point(7, 37);
            this.SendErrorReport.Name = "SendErrorReport";
            this.SendErrorReport.Size = new System.Drawing.Size(157, 17);
            this.SendErrorReport.TabIndex = 33;
            this.SendErrorReport.Text = "&Send this error via Internet";
            this.SendErrorReport.UseVisualStyleBackColor = true;
            this.SendErrorReport.CheckedChanged += new System.EventHandler(this.SendErrorReport_CheckedChanged);
            // 
            // OK
            // 
            this.OK.Anchor = ((AnchorStyles)((AnchorStyles.Top | AnchorStyles.Right)));
            this.OK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.OK.Location = new System.Drawing.Point(173, 3);
            this.OK.Name = "OK";
            this.OK.Size = new System.Drawing.Size(75, 25);
            this.OK.TabIndex = 29;
            this.OK.Text = "&OK";
            this.OK.UseVisualStyleBackColor = true;
            this.OK.Click += new System.EventHandler(this.OK_Click);
            // 
            // Help
            // 
            this.Help.Location = new System.Drawing.Point(90, 3);
            this.Help.Name = "Help";
            this.Help.Size = new System.Drawing.Size(75, 25);
            this.Help.TabIndex = 32;
            this.Help.Text = "&Help";
            this.Help.UseVisualStyleBackColor = true;
            this.Help.Click += new System.EventHandler(this.Help_Click);
            // 
            // Restart
            // 
            this.Restart.Location = new System.Drawing.Point(7, 3);
            this.Restart.Name = "Restart";
            this.Restart.Size = new System.Drawing.Size(75, 25);
            this.Restart.TabIndex = 30;
            this.Restart.Text = "&Restart";
            this.Restart.UseVisualStyleBackColor = true;
            this.Restart.Click += new System.EventHandler(this.Restart_Click);
            // 
            // Details
            // 
            this.Details.Anchor = ((AnchorStyles)((AnchorStyles.Top | AnchorStyles.Right)));
            this.Details.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.Details.Location = new System.Drawing.Point(256, 3);
            this.Details.Name = "Details";
            this.Details.Size = new System.Drawing.Size(75, 25);
            this.Details.TabIndex = 31;
            this.Details.Text = "&Details >>";
            this.Details.UseVisualStyleBackColor = true;
            this.Details.Click += new System.EventHandler(this.Details_Click);
            // 
            // SupportURL
            // 
            this.SupportURL.Anchor = ((AnchorStyles)((AnchorStyles.Top | AnchorStyles.Right)));
            this.SupportURL.AutoSize = true;
            this.SupportURL.Font = new System.Drawing.Font("Tahoma", 8F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.SupportURL.Location = new System.Drawing.Point(215, 57);
            this.SupportURL.Name = "SupportURL";
            this.SupportURL.Size = new System.Drawing.Size(116, 13);
            this.SupportURL.TabIndex = 36;
            this.SupportURL.TabStop = true;
            this.SupportURL.Text = "Go to Support Page";
            this.SupportURL.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // MessageBoxDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(338, 124);
            this.ControlBox = false;
            this.Controls.Add(this.BottomPanel);
            this.Controls.Add(this.ErrorMessageTop);
            this.Controls.Add(this.ErrorImage);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Name = "MessageBoxDialog";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "ExceptionDialogAdvancedMessageBox";
            this.Load += new System.EventHandler(this.MessageBoxDialog_Load);
            ((System.ComponentModel.ISupportInitialize)(this.ErrorImage)).EndInit();
            this.BottomPanel.ResumeLayout(false);
            this.BottomPanel.PerformLayout();
            this.ResumeLayout(false);
        }

	#endregion
    }
}
