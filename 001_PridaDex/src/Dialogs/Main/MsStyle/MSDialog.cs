/*
 * Shows an error report dialog and collects the user's choices into the exception data it is
 * given. The data constructor stores that data and calls UpdateLayout, which shows or hides the
 * e-mail and reproduce panels and trims or grows the form height to match. On load, every caption
 * is replaced by a custom text from the options. Both send buttons validate and save the e-mail
 * through SaveUserEmail, write their choices into OutData, hide the dialog, call
 * DialogLauncher.RunSend and close, while the details link closes with Retry instead.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Text.RegularExpressions;

namespace PridaDex.Dialogs.Main.MsStyle
{
    public partial class MSDialog : BaseDialog
    {
        public MSDialog()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The data must be stored before UpdateLayout runs, because UpdateLayout reads
        /// OutData.SendError and the log options from it.
        /// </summary>
        public MSDialog(ExceptionData exceptData)
        {
            InitializeComponent();
            ExceptData = exceptData;

            this.UpdateLayout();
        }

        private bool SaveUserEmail()
        {
            if (!this.EmailAddressPanel.Visible)
                return true;

            // Check valid email
            if (!String.IsNullOrEmpty(this.Email.Text) && !Regex.IsMatch(this.Email.Text, @"[A-Za-z0-9_.+\-]+?@[A-Za-z0-9\-]+?\.[A-Za-z\-]+?"))
            {
                // Returning false lets the calling click handler keep the dialog open for
                // correction.
                System.Windows.Forms.MessageBox.Show(ExceptData.InData.Options.GetCustomText(MessageType.mtInvalidEmailMsg),
                    ExceptData.InData.Options.GetCustomText(MessageType.mtErrorMsgCaption), MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }

            // Save e-mail in AdvancedXML
            XmlFileData AdvancedXML = new XmlFileData(NorteRenMisc.GetRealFileName("Advanced.xml"));
            AdvancedXML["UserEmail"] = this.Email.Text;
            AdvancedXML.Save();

            // The address also goes into item "3.3" of the last log entry (index Count - 1), read
            // back from the Advanced.xml value just saved.
            this.ExceptData.OutData.UserEmail = Email.Text;

            // Save e-mail in the log
            this.ExceptData.InData.Log.SetSingleLineItemValue("3.3", AdvancedXML["UserEmail"], this.ExceptData.InData.Log.Count - 1);            

            return true;
        }

        /// <summary>
        /// This is the vertical space a control takes in its table row: height 30 with margins 0
        /// and 3 gives 33.
        /// </summary>
        public int ControlHeight(Control control)
        {
            return control.Height+control.Margin.Bottom+control.Margin.Top;
        }

        public void UpdateLayout()
        {
            SuspendLayout();

            bool ShowRestart = this.ArrangeRestartControl(this.Restart);
            this.ArrangeErrorControl(this.ErrorMessage);
            // The designer height of one line is scaled by the line count, so 14 with 3 lines
            // becomes 42.
            ErrorMessage.Height = ErrorMessage.Height * ErrorMessage.Lines.Length;
            ArrangeSendControl(this.SendErrorReport, null);

            // The e-mail panel appears only if SendError is already true when the dialog is built.
            bool ShowEmail = ExceptData.OutData.SendError;
            bool ShowReproduce = (ExceptData.InData.Options.LogOptions & LogOptions.loAppendReproduceText) != 0;

            // Load Email from AdvancedXML
            XmlFileData AdvancedXML = new XmlFileData(NorteRenMisc.GetRealFileName("Advanced.xml"));

            this.EmailAddressPanel.Visible = ShowEmail;
            // A previously saved address is prefilled.
            this.Email.Text = AdvancedXML["UserEmail"];

            this.ReproduceTextPanel.Visible = ShowReproduce;

            this.ArrangeHelpControl(this.Help);

            // For example, with Width 419, ClientSize.Width 413, Height 355 and ClientSize.Height
            // 326, widthBorder is 3, heightBorder is 23 and Height becomes 332.
            int widthBorder = (this.Width - this.ClientSize.Width)/2; // left and right border lengths
            int heightBorder = this.Height - this.ClientSize.Height - widthBorder*2; // The rest of the height is the title bar
            this.Height -= heightBorder;
            
            // Email Panel
            if (!ShowEmail)
                this.Height -= ControlHeight(EmailAddressPanel);

            // Reproduce
            if (!ShowReproduce)
                this.Height -= ControlHeight(ReproduceTextPanel);

            // The restart row height is added only when ArrangeRestartControl reports the checkbox
            // as shown.
            if (ShowRestart)
                this.Height += ControlHeight(this.Restart);

            ResumeLayout();
        }

        private void errorDetailsLink_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // The Retry result sets this exit apart from the button paths, which set no result
            // here.
            DialogResult = DialogResult.Retry;
            Close();
        }

        private void MSDialog_Load(object sender, EventArgs e)
        {
            ((Bitmap)ErrorImage.Image).MakeTransparent(Color.FromArgb(255, 251, 82));

            this.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_Caption);
            
            if (ExceptData.InData.Options.TerminateBtnOperation == TerminateBtnOperation.tbRestart)
                this.Restart.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtMSDialog_RestartCaption);
            else
                this.Restart.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtMSDialog_TerminateCaption);

            this.Help.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_CustomButtonCaption);
            this.SendErrorReport.Visible = IsSendOptionShowed();
            this.SendErrorReport.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtMSDialog_SendButtonCaption);
            // When sending is not offered, DontSend is relabelled as an OK button.
            if (IsSendOptionShowed())
                this.DontSend.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtMSDialog_NoSendButtonCaption);
            else
                this.DontSend.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_OKButtonCaption);

            this.TopMessage.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtMSDialog_ErrorMsgCaption);
            this.ErrorReportInfoTitle.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtMSDialog_PleaseCaption);
            this.ErrorReportInfo.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtMSDialog_DescriptionCaption);
            this.ErrorDetailsLinkTitle.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtMSDialog_SeeDetailsCaption);
            this.ErrorDetailsLink.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtMSDialog_SeeClickCaption);
            this.ReproduceTitle.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtMSDialog_HowToReproduceCaption);
            this.EmailTitle.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtMSDialog_EmailCaption);
        }

        private void dontSend_Click(object sender, EventArgs e)
        {
            // In that case the single button takes the send path, so SendError ends up true.
            if (!this.IsSendOptionShowed())
            {
                sendErrorReport_Click(sender, e);
                return;
            }

            if (!this.SaveUserEmail())
                return;

            this.Hide();
            // TerminateOrRestart is changed only when the box is checked; otherwise it keeps its
            // prior value.
            if (this.Restart.Checked)
                ExceptData.OutData.TerminateOrRestart=ExceptData.InData.Options.TerminateBtnOperation;
            ExceptData.OutData.SendError = false;
            DialogLauncher.RunSend(ExceptData);
            this.Close();
        }

        private void sendErrorReport_Click(object sender, EventArgs e)
        {
            if (!this.SaveUserEmail())
                return;
            
            this.Hide();
            if (this.Restart.Checked)
                ExceptData.OutData.TerminateOrRestart = ExceptData.InData.Options.TerminateBtnOperation;
            ExceptData.OutData.SendError = true;
            // Only the send path passes the reproduce text on.
            ExceptData.OutData.ReproduceText = this.Reproduce.Text;
            DialogLauncher.RunSend(ExceptData);
            this.Close();
        }

        private void errorMessage_ContentsResized(object sender, ContentsResizedEventArgs e)
        {
            // The box height tracks its content height, while the form grows on an increase but
            // never shrinks.
            int lastHeight = ((RichTextBox)sender).Height;
            int newHeight = e.NewRectangle.Height;

            ((RichTextBox)sender).Height = newHeight;

            int delta = newHeight-lastHeight;
            if (delta>0)
                this.Height += delta;
        }

        private void help_Click(object sender, EventArgs e)
        {
            // The dialog closes only when the notification returns true.
            if (ExceptionHandler.CallCustomButtonClickNotify())
                Close();
        }
    }
}
