/*
 * Defines a base window for exception dialogs that fills its controls from an ExceptionData
 * settings object. Derived dialogs call the Arrange methods to set each control's caption and
 * visibility from option flags and custom texts. On load, the form applies topmost mode and can
 * start an auto-close timer. When that timer fires, the form clears the user's output choices,
 * runs the send step, and ends the modal dialog. A static counter shared by every instance decides
 * when the restart or terminate button may appear.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace PridaDex
{
	public class BaseDialog : Form
	{
        /// <summary>
        /// Static, so one count is shared by all dialogs in the process. Times exposes it
        /// read-only.
        /// </summary>
        private static int times = 0;
        private ExceptionData __ExceptData;
        private System.Windows.Forms.Timer CloseTimer;
        private IContainer components = null;
        public ExceptionData ExceptData {
            get { return __ExceptData; }
            set { __ExceptData = value; }
        }
        public int Times {
            get {
                return times;
            }
        }

        public BaseDialog() : base()
        {
            InitializeComponent();
            // Only the parameterless constructor counts, and message box dialogs are never
            // counted.
            if (!(this is PridaDex.Dialogs.Main.MessageBox.MessageBoxDialog))
                times += 1;
        }

        public BaseDialog(ExceptionData exceptData) : base()
        {
            InitializeComponent();
            __ExceptData = exceptData;
        }

        protected override CreateParams CreateParams {
            get {
                CreateParams cp = base.CreateParams;
                // ORs one extra window class style bit into the base parameters, so every derived
                // dialog gets it.
                cp.ClassStyle = cp.ClassStyle | 0x200;
                return cp;
            }
        }
        public bool CanShowRestartButton()
        {
            // The plain & evaluates both sides. With ErrorsNumberToShowTerminateBtn 3, a Times of
            // 2 gives false and a Times of 3 gives true, as long as the operation is not tbNone.
            return ExceptData.InData.Options.TerminateBtnOperation != TerminateBtnOperation.tbNone 
            & !(Times < ExceptData.InData.Options.ErrorsNumberToShowTerminateBtn);
        }

        public bool IsSendOptionShowed()
        {
            return  ((ExceptData.InData.Options.ExceptionDialogOptions & ExceptionDialogOptions.edoShowAttachErrorOption) != 0) && ExceptData.OutData.SendError && PridaDex.Dialogs.Main.DialogLauncher.CanSendAndSave(ExceptData);
        }
        public bool IsSendScreenshotOptionShowed()
        {
            return IsSendOptionShowed() & ((ExceptData.InData.Options.ExceptionDialogOptions & ExceptionDialogOptions.edoShowAttachScreenshotOption) != 0);
        }

        public bool ArrangeRestartControl(Control control)
        {
            // Same test as CanShowRestartButton. The caption below is set even when the control
            // ends up hidden.
            bool canShowRestart = ExceptData.InData.Options.TerminateBtnOperation != TerminateBtnOperation.tbNone & !(Times < ExceptData.InData.Options.ErrorsNumberToShowTerminateBtn);
            switch (ExceptData.InData.Options.TerminateBtnOperation)
            {
                case TerminateBtnOperation.tbRestart:
                    control.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_RestartButtonCaption);
                    break;
                // Every operation other than tbRestart, tbNone included, gets the terminate
                // caption.
                default:
                    control.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_TerminateButtonCaption);
                    break;
            }
            control.Visible = canShowRestart;
            return canShowRestart;
        }
        public void ArrangeErrorControl(Control control)
        {
            control.Text = ExceptData.InData.ErrorMessage;
        }
        public void ArrangeSendControl(Control control, Control secondControl)
        {
            control.Visible = IsSendOptionShowed();
            control.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_SendMessage);
            // The checked state comes only from the edoSendErrorReport flag, whatever the
            // visibility. secondControl is touched only for a CheckBox and is enabled exactly when
            // it starts checked.
            if (control is CheckBox)
            {
                bool canSend = (ExceptData.InData.Options.ExceptionDialogOptions & ExceptionDialogOptions.edoSendErrorReport) != 0;
                ((CheckBox)control).Checked = canSend;
                secondControl.Enabled = canSend;
            }
        }
        public void ArrangeScreenshotControl(Control control)
        {
            control.Visible = IsSendScreenshotOptionShowed();
            control.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_ScreenshotMessage);
            if (control is CheckBox)
            {
                ((CheckBox)control).Checked = (ExceptData.InData.Options.ExceptionDialogOptions & ExceptionDialogOptions.edoSendScreenshot) != 0;
            }
        }
        public void ArrangeCopyControl(Control control)
        {
            control.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_CopyMessage);
            control.Visible = (ExceptData.InData.Options.ExceptionDialogOptions & ExceptionDialogOptions.edoShowCopyErrorOption) != 0;
        }
        public void ArrangeSupportControl(Control control)
        {
            control.Text = ExceptData.InData.Options.SupportURL;
            // A null or empty SupportURL hides the control.
            control.Visible = !string.IsNullOrEmpty(control.Text);
        }
        public void ArrangeHelpControl(Control control)
        {
            control.Visible = (ExceptData.InData.Options.ExceptionDialogOptions & ExceptionDialogOptions.edoShowCustomButton) != 0;
            control.Text = ExceptData.InData.Options.GetCustomText(MessageType.mtDialog_CustomButtonCaption);
        }

        private void BaseDialog_Load(object sender, EventArgs e)
        {
            // Dialogs built without ExceptionData skip both topmost mode and auto-close.
            if (ExceptData == null)
                return;
            this.TopMost = (ExceptData.InData.Options.ExceptionDialogOptions & ExceptionDialogOptions.edoShowInTopMostMode) != 0;
            if (ExceptData.InData.Options.AutoCloseDialogSecs > 0)
            {
                // The setting is in seconds and Interval is in milliseconds, so 30 becomes 30000.
                CloseTimer.Interval = ExceptData.InData.Options.AutoCloseDialogSecs * 1000;
                CloseTimer.Enabled = true;
            }
        }

        private void CloseTimer_Tick(object sender, EventArgs e)
        {
            // The timer is not stopped here, so a tick while the form is hidden does nothing.
            if (!this.Visible)
                return;
            this.Hide();
            // Auto-close clears every user choice, so the send step runs without clipboard copy,
            // error send, screenshot or reproduce text.
            ExceptData.OutData.CopyToClipboard = false;
            ExceptData.OutData.SendError = false;
            ExceptData.OutData.SendScreenshot = false;
            ExceptData.OutData.ReproduceText = "";
            PridaDex.Dialogs.Main.DialogLauncher.RunSend(ExceptData);
            // Ends the modal dialog as OK does; a plain Close gives Cancel, which takes the
            // compact view back to the detailed one and would send a second time.
            DialogResult = DialogResult.OK;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// CloseTimer is created inside the components container, so Dispose releases it along with
        /// the form.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.CloseTimer = new System.Windows.Forms.Timer(this.components);
            this.SuspendLayout();
            // 
            // CloseTimer
            // 
            this.CloseTimer.Tick += new System.EventHandler(this.CloseTimer_Tick);
            // 
            // BaseDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(293, 242);
            this.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Name = "BaseDialog";
            this.Text = "ExceptionDialogAdvanced";
            this.Load += new System.EventHandler(this.BaseDialog_Load);
            this.ResumeLayout(false);
        }

    }
}
