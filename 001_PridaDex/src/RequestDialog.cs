/*
 * A form that asks the user for free text. A prompt label, a multiline text box and one button are
 * stacked in a three-row table. The second constructor sets the caption, the prompt and the button
 * text.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using PridaDex;

namespace PridaDex {
  /// <summary>
  /// RequestDialog used to request for some data from user
  /// </summary>
	public class RequestDialog : Form {
		private Button OK;
		public TextBox txtReproduce;
		public Label lblReproduce;
		private TableLayoutPanel tableLayoutPanel1;  

		private System.ComponentModel.IContainer components = null;

    /// <summary>
    /// Initializes a new instance of the RequestDialog class.
    /// </summary>
    public RequestDialog() {
      InitializeComponent();
    }
		
    /// <summary>
    /// Initializes a new instance of the RequestDialog class.
    /// </summary>
    public RequestDialog(string caption, string requestText,
    					 string okText) {
      // InitializeComponent must run first, because the controls it creates are null until then
      // and setting their text earlier would throw.
      InitializeComponent();
      this.Text = caption;
      lblReproduce.Text = requestText;
      OK.Text = okText;
    }

    /// <summary>
    /// Reads the text box on each access rather than keeping a copy.
    /// </summary>
    public string ReproduceText {
      get {
      		return txtReproduce.Text;
      }
    }   

    /// <summary>
    /// OK sets OK and Escape sets Cancel, so callers can tell the two apart.
    /// </summary>
    private void OK_Click(object sender, EventArgs e) {
      DialogResult = DialogResult.OK;
      Close();
    }
		/// <summary>
		/// Cancel and close the dialog on Escape
		/// </summary>
		protected override bool ProcessDialogKey(Keys keyData) {
			switch (keyData) {
				case Keys.Escape:
          DialogResult = DialogResult.Cancel;
          Close();
          return true;
			}
			return base.ProcessDialogKey(keyData);
		}	
    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose( bool disposing )
    {
    	if( disposing && components != null )
    	{
    		components.Dispose();
    	}
    	base.Dispose( disposing );
    }

    /// <summary>
    /// ControlBox is false, so the title bar has no close button. Escape, handled in
    /// ProcessDialogKey, is the only other way out besides OK, and it yields Cancel.
    /// </summary>
    private void InitializeComponent() {
      this.OK = new System.Windows.Forms.Button();
      this.txtReproduce = new System.Windows.Forms.TextBox();
      this.lblReproduce = new System.Windows.Forms.Label();
      this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
      this.tableLayoutPanel1.SuspendLayout();
      this.SuspendLayout();
      // 
      // OK
      // 
      this.OK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
      this.OK.AutoSize = true;
      this.OK.Location = new System.Drawing.Point(526, 273);
      this.OK.Margin = new System.Windows.Forms.Padding(4);
      this.OK.Name = "OK";
      this.OK.Size = new System.Drawing.Size(100, 27);
      this.OK.TabIndex = 11;
      this.OK.Text = "&OK";
      this.OK.UseVisualStyleBackColor = true;
      this.OK.Click += new System.EventHandler(this.OK_Click);
      // 
      // txtReproduce
      // 
      this.txtReproduce.Dock = System.Windows.Forms.DockStyle.Fill;
      this.txtReproduce.Font = new System.Drawing.Font("Lucida Console", 8F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.txtReproduce.Location = new System.Drawing.Point(13, 35);
      this.txtReproduce.Margin = new System.Windows.Forms.Padding(13, 4, 13, 4);
      this.txtReproduce.Multiline = true;
      this.txtReproduce.Name = "txtReproduce";
      this.txtReproduce.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
      this.txtReproduce.Size = new System.Drawing.Size(604, 230);
      this.txtReproduce.TabIndex = 10;
      // 
      // lblReproduce
      //
      this.lblReproduce.AutoSize = true;
      this.lblReproduce.Dock = System.Windows.Forms.DockStyle.Top;
      this.lblReproduce.Location = new System.Drawing.Point(4, 0);
      this.lblReproduce.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
      this.lblReproduce.Name = "lblReproduce";
      this.lblReproduce.Size = new System.Drawing.Size(622, 17);
      this.lblReproduce.TabIndex = 9;
      this.lblReproduce.Text = "Please describe the steps to reproduce the error:";
      // 
      // tableLayoutPanel1
      // 
      this.tableLayoutPanel1.ColumnCount = 1;
      this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
      this.tableLayoutPanel1.Controls.Add(this.lblReproduce, 0, 0);
      this.tableLayoutPanel1.Controls.Add(this.OK, 0, 2);
      this.tableLayoutPanel1.Controls.Add(this.txtReproduce, 0, 1);
      this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill;
      this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
      this.tableLayoutPanel1.Name = "tableLayoutPanel1";
      this.tableLayoutPanel1.RowCount = 3;
      this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10F));
      this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 75F));
      this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 15F));
      this.tableLayoutPanel1.Size = new System.Drawing.Size(630, 318);
      this.tableLayoutPanel1.TabIndex = 12;
      // 
      // RequestDialog
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.ClientSize = new System.Drawing.Size(630, 318);
      this.ControlBox = false;
      this.Controls.Add(this.tableLayoutPanel1);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
      this.Margin = new System.Windows.Forms.Padding(4);
      this.Name = "RequestDialog";
      this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
      this.Text = "RequestDialog";
      this.tableLayoutPanel1.ResumeLayout(false);
      this.tableLayoutPanel1.PerformLayout();
      this.ResumeLayout(false);
    }
	}
}
