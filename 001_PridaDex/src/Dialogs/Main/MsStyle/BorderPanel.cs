using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace PridaDex.Dialogs.Main.MsStyle
{
	/// <summary>
	/// Hidden from the designer toolbox; the border colour is set from code through BorderColor.
	/// </summary>
	[ToolboxItem(false)]
	public class BorderPanel : System.Windows.Forms.Panel
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;
	
		public BorderPanel()
		{

			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

		}

		// Fields...
		private Color __BorderColor;

		// Properties...
		public System.Drawing.Color BorderColor
		{
			get { return __BorderColor; }
			// Setting the colour does not repaint; the new colour shows on the next paint.
			set { __BorderColor = value; }
		}

		/// <summary>
		/// Draws a one-pixel rectangle in BorderColor before the base painting runs.
		/// </summary>
		protected override void OnPaint(System.Windows.Forms.PaintEventArgs e)
		{
			// In OnPaint method you should always call the 
			// base class method to ensure the event is
			// fired for any users of the class.
			Pen p;

			p = new Pen(this.BorderColor, 1);
			// Width - 1 and Height - 1 keep the right and bottom edges inside the client area; a
			// 100x50 panel gets a rectangle from (0,0) to (99,49).
			e.Graphics.DrawRectangle(p, new Rectangle(0, 0, this.Width - 1, this.Height - 1));
			p.Dispose();

			// Raises Paint for subscribers after the border is drawn, so their drawing lands on
			// top of it.
			base.OnPaint(e);
		}

		private void BorderPanel_Load(object sender, EventArgs e)
		{
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null){
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.SuspendLayout();
			// 
			// BorderPanel
			// 
			this.Name = "BorderPanel";
			this.ResumeLayout(false);
		}
		#endregion
	}
}
