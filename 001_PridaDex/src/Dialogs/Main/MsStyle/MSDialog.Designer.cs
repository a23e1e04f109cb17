using System.Windows.Forms;
using System.ComponentModel;
using PridaDex.Dialogs.Main.MsStyle;

namespace PridaDex.Dialogs.Main.MsStyle
{
    partial class MSDialog
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private IContainer components = null;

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
            this.MainTable = new System.Windows.Forms.TableLayoutPanel();
            this.TopMessagePanel = new PridaDex.Dialogs.Main.MsStyle.BorderPanel();
            this.ErrorImage = new System.Windows.Forms.PictureBox();
            this.TopMessage = new System.Windows.Forms.Label();
            this.ErrorMessage = new System.Windows.Forms.RichTextBox();
            this.Restart = new System.Windows.Forms.CheckBox();
            this.InformationTextPanel = new System.Windows.Forms.Panel();
            this.ErrorReportInfo = new System.Windows.Forms.Label();
            this.ErrorReportInfoTitle = new System.Windows.Forms.Label();
            this.ErrorReportPanel = new System.Windows.Forms.Panel();
            this.ErrorDetailsLink = new System.Windows.Forms.LinkLabel();
            this.ErrorDetailsLinkTitle = new System.Windows.Forms.Label();
            this.ReproduceTextPanel = new System.Windows.Forms.Panel();
            this.Reproduce = new System.Windows.Forms.TextBox();
            this.ReproduceTitle = new System.Windows.Forms.Label();
            this.EmailAddressPanel = new System.Windows.Forms.Panel();
            this.Email = new System.Windows.Forms.TextBox();
            this.EmailTitle = new System.Windows.Forms.Label();
            this.ButtonsPanel = new System.Windows.Forms.Panel();
            this.DontSend = new System.Windows.Forms.Button();
            this.SendErrorReport = new System.Windows.Forms.Button();
            this.Help = new System.Windows.Forms.Button();
            this.MainTable.SuspendLayout();
            this.TopMessagePanel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ErrorImage)).BeginInit();
            this.InformationTextPanel.SuspendLayout();
            this.ErrorReportPanel.SuspendLayout();
            this.ReproduceTextPanel.SuspendLayout();
            this.EmailAddressPanel.SuspendLayout();
            this.ButtonsPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // mainTable
            // 
            this.MainTable.AutoSize = true;
            this.MainTable.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.MainTable.ColumnCount = 1;
            this.MainTable.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.MainTable.Controls.Add(this.TopMessagePanel, 0, 0);
            this.MainTable.Controls.Add(this.ErrorMessage, 0, 1);
            this.MainTable.Controls.Add(this.Restart, 0, 2);
            this.MainTable.Controls.Add(this.InformationTextPanel, 0, 3);
            this.MainTable.Controls.Add(this.ErrorReportPanel, 0, 4);
            this.MainTable.Controls.Add(this.ReproduceTextPanel, 0, 5);
            this.MainTable.Controls.Add(this.EmailAddressPanel, 0, 6);
            this.MainTable.Controls.Add(this.ButtonsPanel, 0, 7);
            this.MainTable.Dock = System.Windows.Forms.DockStyle.Top;
            this.MainTable.Location = new System.Drawing.Point(0, 0);
            this.MainTable.Margin = new System.Windows.Forms.Padding(0);
            this.MainTable.Name = "MainTable";
            this.MainTable.RowCount = 8;
            this.MainTable.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.MainTable.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.MainTable.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.MainTable.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.MainTable.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.MainTable.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.MainTable.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.MainTable.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.MainTable.Size = new System.Drawing.Size(413, 325);
            this.MainTable.TabIndex = 0;
            // 
            // TopMessagePanel
            // 
            this.TopMessagePanel.BackColor = System.Drawing.Color.White;
            this.TopMessagePanel.BorderColor = System.Drawing.Color.Black;
            this.TopMessagePanel.Controls.Add(this.ErrorImage);
            this.TopMessagePanel.Controls.Add(this.TopMessage);
            this.TopMessagePanel.Location = new System.Drawing.Point(0, 0);
            this.TopMessagePanel.Margin = new System.Windows.Forms.Padding(0);
            this.TopMessagePanel.Name = "TopMessagePanel";
            this.TopMessagePanel.Size = new System.Drawing.Size(413, 51);
            this.TopMessagePanel.TabIndex = 29;
            // 
            // ErrorImage
            // 
            this.ErrorImage.Image = global::PridaDex.Properties.Resources.Error;
            this.ErrorImage.Location = new System.Drawing.Point(373, 9);
            this.ErrorImage.Name = "ErrorImage";
            this.ErrorImage.Size = new System.Drawing.Size(32, 32);
            this.ErrorImage.TabIndex = 2;
            this.ErrorImage.TabStop = false;
            // 
            // TopMessage
            // 
            this.TopMessage.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.TopMessage.BackColor = System.Drawing.Color.White;
            this.TopMessage.Font = new System.Drawing.Font("Tahoma", 8F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.TopMessage.Location = new System.Drawing.Point(4, 11);
            this.TopMessage.Margin = new System.Windows.Forms.Padding(5, 0, 0, 0);
            this.TopMessage.Name = "TopMessage";
            this.TopMessage.Size = new System.Drawing.Size(356, 27);
            this.TopMessage.TabIndex = 0;
            this.TopMessage.Text = "The application has encountered a problem. We are sorry for the inconvenience.";
            // 
            // ErrorMessage
            // 
            this.ErrorMessage.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.ErrorMessage.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.ErrorMessage.Location = new System.Drawing.Point(8, 59);
            this.ErrorMessage.Margin = new System.Windows.Forms.Padding(8, 8, 8, 0);
            this.ErrorMessage.Name = "ErrorMessage";
            this.ErrorMessage.ReadOnly = true;
            this.ErrorMessage.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.None;
            this.ErrorMessage.Size = new System.Drawing.Size(397, 14);
            this.ErrorMessage.TabIndex = 30;
            this.ErrorMessage.TabStop = false;
            this.ErrorMessage.Text = "Error";
            this.ErrorMessage.ContentsResized += new System.Windows.Forms.ContentsResizedEventHandler(this.errorMessage_ContentsResized);
            // 
            // Restart
            // 
            this.Restart.Location = new System.Drawing.Point(8, 79);
            this.Restart.Margin = new System.Windows.Forms.Padding(8, 6, 7, 1);
            this.Restart.Name = "Restart";
            this.Restart.Size = new System.Drawing.Size(397, 17);
            this.Restart.TabIndex = 31;
            this.Restart.Text = "Restart Application.";
            this.Restart.UseVisualStyleBackColor = true;
            // 
            // InformationTextPanel
            // 
            this.InformationTextPanel.Controls.Add(this.ErrorReportInfo);
            this.InformationTextPanel.Controls.Add(this.ErrorReportInfoTitle);
            this.InformationTextPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.InformationTextPanel.Location = new System.Drawing.Point(0, 98);
            this.InformationTextPanel.Margin = new System.Windows.Forms.Padding(0, 1, 0, 0);
            this.InformationTextPanel.Name = "InformationTextPanel";
            this.InformationTextPanel.Size = new System.Drawing.Size(413, 50);
            this.InformationTextPanel.TabIndex = 32;
            // 
            // ErrorReportInfo
            // 
            this.ErrorReportInfo.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.ErrorReportInfo.Location = new System.Drawing.Point(5, 19);
            this.ErrorReportInfo.Margin = new System.Windows.Forms.Padding(5, 1, 8, 0);
            this.ErrorReportInfo.Name = "ErrorReportInfo";
            this.ErrorReportInfo.Size = new System.Drawing.Size(403, 27);
            this.ErrorReportInfo.TabIndex = 1;
            this.ErrorReportInfo.Text = "We have created an error report that you can send to us. We will treat this report as confidential and anonymous.";
            // 
            // ErrorReportInfoTitle
            // 
            this.ErrorReportInfoTitle.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.ErrorReportInfoTitle.Font = new System.Drawing.Font("Tahoma", 8F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.ErrorReportInfoTitle.Location = new System.Drawing.Point(5, 4);
            this.ErrorReportInfoTitle.Margin = new System.Windows.Forms.Padding(5, 8, 8, 0);
            this.ErrorReportInfoTitle.Name = "ErrorReportInfoTitle";
            this.ErrorReportInfoTitle.Size = new System.Drawing.Size(403, 14);
            this.ErrorReportInfoTitle.TabIndex = 0;
            this.ErrorReportInfoTitle.Text = "Please tell us about this problem.";
            // 
            // ErrorReportPanel
            // 
            this.ErrorReportPanel.Controls.Add(this.ErrorDetailsLink);
            this.ErrorReportPanel.Controls.Add(this.ErrorDetailsLinkTitle);
            this.ErrorReportPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ErrorReportPanel.Location = new System.Drawing.Point(0, 148);
            this.ErrorReportPanel.Margin = new System.Windows.Forms.Padding(0, 0, 0, 2);
            this.ErrorReportPanel.Name = "ErrorReportPanel";
            this.ErrorReportPanel.Size = new System.Drawing.Size(413, 30);
            this.ErrorReportPanel.TabIndex = 33;
            // 
            // ErrorDetailsLink
            // 
            this.ErrorDetailsLink.AutoSize = true;
            this.ErrorDetailsLink.Location = new System.Drawing.Point(221, 7);
            this.ErrorDetailsLink.Name = "ErrorDetailsLink";
            this.ErrorDetailsLink.Size = new System.Drawing.Size(51, 13);
            this.ErrorDetailsLink.TabIndex = 15;
            this.ErrorDetailsLink.TabStop = true;
            this.ErrorDetailsLink.Text = "click here";
            this.ErrorDetailsLink.VisitedLinkColor = System.Drawing.Color.Blue;
            this.ErrorDetailsLink.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.errorDetailsLink_LinkClicked);
            // 
            // ErrorDetailsLinkTitle
            // 
            this.ErrorDetailsLinkTitle.AutoSize = true;
            this.ErrorDetailsLinkTitle.Location = new System.Drawing.Point(5, 7);
            this.ErrorDetailsLinkTitle.Margin = new System.Windows.Forms.Padding(5, 8, 8, 17);
            this.ErrorDetailsLinkTitle.Name = "ErrorDetailsLinkTitle";
            this.ErrorDetailsLinkTitle.Size = new System.Drawing.Size(217, 13);
            this.ErrorDetailsLinkTitle.TabIndex = 14;
            this.ErrorDetailsLinkTitle.TabStop = true;
            this.ErrorDetailsLinkTitle.Text = "To see what data the error report contains,";
            // 
            // ReproduceTextPanel
            // 
            this.ReproduceTextPanel.Controls.Add(this.Reproduce);
            this.ReproduceTextPanel.Controls.Add(this.ReproduceTitle);
            this.ReproduceTextPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ReproduceTextPanel.Location = new System.Drawing.Point(3, 183);
            this.ReproduceTextPanel.Margin = new System.Windows.Forms.Padding(3, 3, 3, 0);
            this.ReproduceTextPanel.Name = "ReproduceTextPanel";
            this.ReproduceTextPanel.Size = new System.Drawing.Size(407, 75);
            this.ReproduceTextPanel.TabIndex = 34;
            // 
            // Reproduce
            // 
            this.Reproduce.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.Reproduce.Font = new System.Drawing.Font("Lucida Console", 8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Reproduce.Location = new System.Drawing.Point(5, 20);
            this.Reproduce.Margin = new System.Windows.Forms.Padding(8, 2, 8, 5);
            this.Reproduce.Multiline = true;
            this.Reproduce.Name = "Reproduce";
            this.Reproduce.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.Reproduce.Size = new System.Drawing.Size(397, 52);
            this.Reproduce.TabIndex = 8;
            // 
            // ReproduceTitle
            // 
            this.ReproduceTitle.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.ReproduceTitle.Location = new System.Drawing.Point(2, 5);
            this.ReproduceTitle.Margin = new System.Windows.Forms.Padding(5, 3, 8, 0);
            this.ReproduceTitle.Name = "ReproduceTitle";
            this.ReproduceTitle.Size = new System.Drawing.Size(397, 13);
            this.ReproduceTitle.TabIndex = 7;
            this.ReproduceTitle.Text = "What were you doing when the problem happened (optional)?";
            this.ReproduceTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // EmailAddressPanel
            // 
            this.EmailAddressPanel.Controls.Add(this.Email);
            this.EmailAddressPanel.Controls.Add(this.EmailTitle);
            this.EmailAddressPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.EmailAddressPanel.Location = new System.Drawing.Point(3, 258);
            this.EmailAddressPanel.Margin = new System.Windows.Forms.Padding(3, 0, 3, 3);
            this.EmailAddressPanel.Name = "EmailAddressPanel";
            this.EmailAddressPanel.Size = new System.Drawing.Size(407, 30);
            this.EmailAddressPanel.TabIndex = 35;
            // 
            // Email
            // 
            this.Email.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.Email.Font = new System.Drawing.Font("Lucida Console", 8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.Email.Location = new System.Drawing.Point(128, 5);
            this.Email.Margin = new System.Windows.Forms.Padding(0, 3, 8, 12);
            this.Email.Name = "Email";
            this.Email.Size = new System.Drawing.Size(274, 18);
            this.Email.TabIndex = 10;
            // 
            // EmailTitle
            // 
            this.EmailTitle.AutoSize = true;
            this.EmailTitle.Location = new System.Drawing.Point(3, 7);
            this.EmailTitle.Margin = new System.Windows.Forms.Padding(5, 5, 0, 0);
            this.EmailTitle.Name = "EmailTitle";
            this.EmailTitle.Size = new System.Drawing.Size(125, 13);
            this.EmailTitle.TabIndex = 9;
            this.EmailTitle.Text = "Email address (optional):";
            // 
            // ButtonsPanel
            // 
            this.ButtonsPanel.Controls.Add(this.DontSend);
            this.ButtonsPanel.Controls.Add(this.SendErrorReport);
            this.ButtonsPanel.Controls.Add(this.Help);
            this.ButtonsPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ButtonsPanel.Location = new System.Drawing.Point(3, 294);
            this.ButtonsPanel.Name = "ButtonsPanel";
            this.ButtonsPanel.Size = new System.Drawing.Size(407, 28);
            this.ButtonsPanel.TabIndex = 36;
            // 
            // DontSend
            // 
            this.DontSend.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.DontSend.AutoSize = true;
            this.DontSend.Location = new System.Drawing.Point(327, 2);
            this.DontSend.Margin = new System.Windows.Forms.Padding(3, 3, 8, 8);
            this.DontSend.Name = "DontSend";
            this.DontSend.Size = new System.Drawing.Size(75, 23);
            this.DontSend.TabIndex = 14;
            this.DontSend.Text = "&Don\'t Send";
            this.DontSend.UseVisualStyleBackColor = true;
            this.DontSend.Click += new System.EventHandler(this.dontSend_Click);
            // 
            // SendErrorReport
            // 
            this.SendErrorReport.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.SendErrorReport.AutoSize = true;
            this.SendErrorReport.Location = new System.Drawing.Point(212, 2);
            this.SendErrorReport.Margin = new System.Windows.Forms.Padding(3, 3, 5, 8);
            this.SendErrorReport.Name = "SendErrorReport";
            this.SendErrorReport.Size = new System.Drawing.Size(107, 23);
            this.SendErrorReport.TabIndex = 13;
            this.SendErrorReport.Text = "&Send Error Report";
            this.SendErrorReport.UseVisualStyleBackColor = true;
            this.SendErrorReport.Click += new System.EventHandler(this.sendErrorReport_Click);
            // 
            // Help
            // 
            this.Help.AutoSize = true;
            this.Help.Location = new System.Drawing.Point(5, 2);
            this.Help.Margin = new System.Windows.Forms.Padding(8, 9, 3, 8);
            this.Help.Name = "Help";
            this.Help.Size = new System.Drawing.Size(75, 23);
            this.Help.TabIndex = 12;
            this.Help.Text = "&Help";
            this.Help.UseVisualStyleBackColor = true;
            this.Help.Click += new System.EventHandler(this.help_Click);
            // 
            // MSDialog
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(413, 326);
            this.ControlBox = false;
            this.Controls.Add(this.MainTable);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "MSDialog";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Error occurred";
            this.Load += new System.EventHandler(this.MSDialog_Load);
            this.MainTable.ResumeLayout(false);
            this.TopMessagePanel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.ErrorImage)).EndInit();
            this.InformationTextPanel.ResumeLayout(false);
            this.ErrorReportPanel.ResumeLayout(false);
            this.ErrorReportPanel.PerformLayout();
            this.ReproduceTextPanel.ResumeLayout(false);
            this.ReproduceTextPanel.PerformLayout();
            this.EmailAddressPanel.ResumeLayout(false);
            this.EmailAddressPanel.PerformLayout();
            this.ButtonsPanel.ResumeLayout(false);
            this.ButtonsPanel.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        private TableLayoutPanel MainTable;
        private BorderPanel TopMessagePanel;
        private PictureBox ErrorImage;
        private Label TopMessage;
        private RichTextBox ErrorMessage;
        private CheckBox Restart;
        private Panel InformationTextPanel;
        private Label ErrorReportInfo;
        private Label ErrorReportInfoTitle;
        private Panel ErrorReportPanel;
        private LinkLabel ErrorDetailsLink;
        private Label ErrorDetailsLinkTitle;
        private Panel ReproduceTextPanel;
        private TextBox Reproduce;
        private Label ReproduceTitle;
        private Panel EmailAddressPanel;
        private TextBox Email;
        private Label EmailTitle;
        private Panel ButtonsPanel;
        private Button DontSend;
        private Button SendErrorReport;
        private Button Help;
    }
}
