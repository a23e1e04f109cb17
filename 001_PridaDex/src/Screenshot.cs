/*
 * Captures the screen into a static bitmap exposed by CapturedScreenshot. Each Create method sizes
 * a 32-bit bitmap to its area, copies that screen area into it, then replaces the field with
 * ImageQuantizer's result, so only the latest capture is kept. The window captures exclude the
 * window rectangles from the clip and fill the rest gray. When the window captures find nothing to
 * capture they return early, keeping the previous bitmap.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Windows.Forms;

namespace PridaDex
{
	/// <summary>
	///   The <c>Screenshot</c> class provides methods for taking and storing screen shots.
	/// </summary>
	public static class Screenshot
	{
		/// <summary>
		/// Null until the first capture; each capture replaces it.
		/// </summary>
		private static Bitmap bmpScreenshot;
		private static Graphics gfxScreenshot;

		public static Bitmap CapturedScreenshot
		{
			get { return bmpScreenshot; }
		}

		/// <summary>
		///   Create a screenshot which covers all currently open windows.
		/// </summary>
		public static void CreateAllWinsowsScreenShot()
		{
			int left = 0, top = 0, bottom = 0, cutWidth = 0, right = 0, cutHeight = 0;
			GraphicsPath gp = new GraphicsPath();
			List<Rectangle> windowRectangles = new List<Rectangle>();
			bool init = false;
			bool atLeastOneWindowOpen = false;

			foreach (Form f in Application.OpenForms)
			{
				if (f.WindowState == FormWindowState.Minimized)
					continue;

				if (!f.Visible)
					continue;

				atLeastOneWindowOpen = true;
				// Reset for each window, so only this window's own overhang shrinks its rectangle.
				cutWidth = 0;
				cutHeight = 0;
				f.Refresh();

				if (!init)
				{
					left = f.Left;
					top = f.Top;
					bottom = f.Bottom;
					right = f.Right;
					init = true;
				}
				else
				{
					if (left > f.Left) left = f.Left;

					if (top > f.Top) top = f.Top;

					if (bottom < f.Bottom) bottom = f.Bottom;

					if (right < f.Right) right = f.Right;
				}

				// When the box starts left of or above 0, the overhang is clamped away and
				// subtracted from the size of this window's rectangle.
				if (left < 0)
				{
					cutWidth = Math.Abs(left);
					left = 0;
				}

				if (top < 0)
				{
					cutHeight = Math.Abs(top);
					top = 0;
				}

				// Right and bottom edges are clamped to the working area of the screen showing
				// this form.
				if (right > Screen.FromControl(f).WorkingArea.Right)
				{
					right = Screen.FromControl(f).WorkingArea.Right;
				}

				if (bottom > Screen.FromControl(f).WorkingArea.Bottom)
				{
					bottom = Screen.FromControl(f).WorkingArea.Bottom;
				}

				// Keeps the window's own position: a form at Left -100 with width 800 is stored as
				// X -100, width 700, which the loop below shifts to X 0, covering its 700 visible
				// columns.
				windowRectangles.Add(new Rectangle(f.Left, f.Top, f.Width - cutWidth, f.Height - cutHeight));
			}

			if (!atLeastOneWindowOpen)
				return;

			int x;
			int y;

			foreach (Rectangle rect in windowRectangles)
			{
				// Moves each rectangle into bitmap coordinates, relative to the box's top-left
				// corner.
				x = rect.X - left;
				y = rect.Y - top;

				if (x < 0)
					x = 0;

				if (y < 0)
					y = 0;

				gp.AddRectangle(new Rectangle(x, y, rect.Width, rect.Height));
			}

			gp.FillMode = FillMode.Winding;

			bmpScreenshot = new Bitmap((right - left), (bottom - top),
				PixelFormat.Format32bppArgb);

			gfxScreenshot = Graphics.FromImage(bmpScreenshot);

			Size s = new Size((right - left), (bottom - top));

			gfxScreenshot.CopyFromScreen(left, top, 0, 0, s, CopyPixelOperation.SourceCopy);
			gfxScreenshot.CompositingQuality = CompositingQuality.HighQuality;
			gfxScreenshot.InterpolationMode = InterpolationMode.HighQualityBicubic;
			// Excluding the window path from the clip makes the fill paint only the area around
			// and between the windows, leaving their pixels as copied.
			gfxScreenshot.ExcludeClip(new Region(gp));

			gfxScreenshot.FillRectangle(Brushes.Gainsboro, 0, 0, bmpScreenshot.Width, bmpScreenshot.Height);

			bmpScreenshot = new ImageQuantizer(255, 8).Quantize(bmpScreenshot);

			gfxScreenshot.Dispose();
		}

		/// <summary>
		///   Create a screenshot of the current active window.
		/// </summary>
		public static void CreateCurrentWindowScreenShot()
		{
			int left = 0, top = 0, bottom = 0, right = 0;
			GraphicsPath gp = new GraphicsPath();
			Rectangle ActiveWindowRectangle = Rectangle.Empty;

			Form f = Form.ActiveForm;

			// With no active form of this application, all its windows are captured instead; a
			// minimized active form leaves the previous bitmap in place.
			if (f == null)
			{
				CreateAllWinsowsScreenShot();
				return;
			}

			if (f.WindowState == FormWindowState.Minimized)
				return;

			f.Refresh();

			left = f.Left;
			top = f.Top;
			right = f.Right;
			bottom = f.Bottom;
			ActiveWindowRectangle = new Rectangle(f.Left, f.Top, f.Width, f.Height);

			int x;
			int y;

			x = ActiveWindowRectangle.X - left;
			y = ActiveWindowRectangle.Y - top;

			if (x < 0)
				x = 0;

			if (y < 0)
				y = 0;

			gp.AddRectangle(new Rectangle(x, y, ActiveWindowRectangle.Width, ActiveWindowRectangle.Height));
			gp.FillMode = FillMode.Winding;

			bmpScreenshot = new Bitmap((right - left), (bottom - top),
				PixelFormat.Format32bppArgb);

			gfxScreenshot = Graphics.FromImage(bmpScreenshot);

			Size s = new Size((right - left), (bottom - top));

			gfxScreenshot.CopyFromScreen(left, top, 0, 0, s, CopyPixelOperation.SourceCopy);
			gfxScreenshot.CompositingQuality = CompositingQuality.HighQuality;
			gfxScreenshot.InterpolationMode = InterpolationMode.HighQualityBicubic;
			gfxScreenshot.ExcludeClip(new Region(gp));

			gfxScreenshot.FillRectangle(Brushes.Gainsboro, 0, 0, bmpScreenshot.Width, bmpScreenshot.Height);

			bmpScreenshot = new ImageQuantizer(255, 8).Quantize(bmpScreenshot);

			gfxScreenshot.Dispose();
		}

		/// <summary>
		///   Create a screenshot of the complete screen(s).
		/// </summary>
		public static void CreateFullScreenShot()
		{
			Rectangle bounds = Rectangle.Empty;
			foreach (Screen screen in Screen.AllScreens)
			{
				// The capture covers the box around all screens: two 1920x1080 screens side by
				// side give 3840x1080, copied from the box's origin.
				bounds = Rectangle.Union(bounds, screen.Bounds);
			}
			bmpScreenshot = new Bitmap(bounds.Width, bounds.Height,
				PixelFormat.Format32bppArgb);

			gfxScreenshot = Graphics.FromImage(bmpScreenshot);

			gfxScreenshot.CopyFromScreen(bounds.X, bounds.Y, 0, 0, bounds.Size, CopyPixelOperation.SourceCopy);

			bmpScreenshot = new ImageQuantizer(255, 8).Quantize(bmpScreenshot);

			gfxScreenshot.Dispose();
		}


		/// <summary>
		/// Returns the first installed encoder whose MimeType equals the argument by exact string
		/// comparison, or null when none does.
		/// </summary>
		private static ImageCodecInfo GetCodecInfo(string mimeType)
		{
			ImageCodecInfo[] encoders;
			encoders = ImageCodecInfo.GetImageEncoders();
			for (int j = 0; j < encoders.Length; j++)
			{
				if (encoders[j].MimeType == mimeType)
					return encoders[j];
			}
			return null;
		}
	}
}
