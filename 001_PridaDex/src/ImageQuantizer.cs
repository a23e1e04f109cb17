using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using System.Runtime.InteropServices;

namespace PridaDex
{
	/// <summary>
	/// Reduces an image to an 8-bit palette image by median cut: the colors are split into at
	/// most maxColors boxes, and each pixel takes the average color of its box.
	/// </summary>
	public class ImageQuantizer
	{
		private readonly int _maxColors;
		private readonly int _mask;

		/// <summary>
		/// A set of colors with its widest channel (as a bit shift) and that channel's range.
		/// </summary>
		private class Box
		{
			public int[] Colors;
			public int Shift;
			public int Range = -1;

			public Box(int[] colors)
			{
				Colors = colors;
				for (int shift = 0; shift <= 16; shift += 8)
				{
					int range = colors.Max(c => (c >> shift) & 0xFF) - colors.Min(c => (c >> shift) & 0xFF);
					if (range > Range)
					{
						Range = range;
						Shift = shift;
					}
				}
			}
		}

		/// <param name="maxColors">Palette size, at most 256.</param>
		/// <param name="maxColorBits">Significant bits kept per color channel, 1 to 8.</param>
		public ImageQuantizer(int maxColors, int maxColorBits)
		{
			_maxColors = maxColors;
			int channel = (0xFF << (8 - maxColorBits)) & 0xFF;
			_mask = (channel << 16) | (channel << 8) | channel;
		}

		public Bitmap Quantize(Bitmap source)
		{
			int width = source.Width, height = source.Height;
			Rectangle rect = new Rectangle(0, 0, width, height);

			// Pixels read as 32-bit ARGB, alpha dropped, channels cut to maxColorBits.
			int[] pixels = new int[width * height];
			BitmapData src = source.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb);
			for (int y = 0; y < height; y++)
				Marshal.Copy(src.Scan0 + y * src.Stride, pixels, y * width, width);
			source.UnlockBits(src);

			Dictionary<int, int> counts = new Dictionary<int, int>();
			for (int i = 0; i < pixels.Length; i++)
			{
				pixels[i] &= _mask;
				int n;
				counts.TryGetValue(pixels[i], out n);
				counts[pixels[i]] = n + 1;
			}

			// The box with the widest channel is cut at its pixel median along that channel, until
			// there are maxColors boxes or each box holds a single color.
			List<Box> boxes = new List<Box> { new Box(counts.Keys.ToArray()) };
			while (boxes.Count < _maxColors)
			{
				Box widest = boxes.OrderByDescending(b => b.Range).First();
				if (widest.Range == 0) break;
				int shift = widest.Shift;
				int[] sorted = (int[])widest.Colors.Clone();
				Array.Sort(sorted.Select(c => (c >> shift) & 0xFF).ToArray(), sorted);
				long half = sorted.Sum(c => (long)counts[c]) / 2, sum = counts[sorted[0]];
				int cut = 1;
				while (cut < sorted.Length - 1 && sum < half)
					sum += counts[sorted[cut++]];
				boxes.Remove(widest);
				boxes.Add(new Box(sorted.Take(cut).ToArray()));
				boxes.Add(new Box(sorted.Skip(cut).ToArray()));
			}

			Bitmap result = new Bitmap(width, height, PixelFormat.Format8bppIndexed);
			// Palette returns a copy, so it is assigned back once filled. Each entry is the
			// pixel-weighted average of its box.
			ColorPalette pal = result.Palette;
			Dictionary<int, byte> index = new Dictionary<int, byte>();
			for (int i = 0; i < pal.Entries.Length; i++)
			{
				if (i >= boxes.Count)
				{
					pal.Entries[i] = Color.Black;
					continue;
				}
				long r = 0, g = 0, b = 0, total = 0;
				foreach (int c in boxes[i].Colors)
				{
					int n = counts[c];
					r += ((c >> 16) & 0xFF) * n;
					g += ((c >> 8) & 0xFF) * n;
					b += (c & 0xFF) * n;
					total += n;
					index[c] = (byte)i;
				}
				pal.Entries[i] = Color.FromArgb((int)(r / total), (int)(g / total), (int)(b / total));
			}
			result.Palette = pal;

			byte[] line = new byte[width];
			BitmapData dst = result.LockBits(rect, ImageLockMode.WriteOnly, PixelFormat.Format8bppIndexed);
			for (int y = 0; y < height; y++)
			{
				for (int x = 0; x < width; x++)
					line[x] = index[pixels[y * width + x]];
				Marshal.Copy(line, 0, dst.Scan0 + y * dst.Stride, width);
			}
			result.UnlockBits(dst);
			return result;
		}
	}
}
