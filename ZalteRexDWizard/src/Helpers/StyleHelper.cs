/*
 * Converts a bitmap into a 32-bit ARGB copy when it has partial transparency, working directly on
 * its locked pixel memory. Also declares native entry points from gdi32, comctl32 and user32 for
 * handle and icon work.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Runtime.InteropServices;

namespace ZalteRex.DWizard.Helpers
{
	public class StyleHelper
	{
		#region Converts Bitmap to Alpha Bitmap
		[DllImport("gdi32.dll", SetLastError = true)]
		static extern bool DeleteObject(IntPtr hObject);

		/// <summary>
		/// Bitmaps under 32 bits per pixel are returned as the same instance. Others come back as
		/// new Bitmap objects that the caller owns.
		/// </summary>
		public static Bitmap BitmapToAlphaBitmap(Bitmap bmp)
		{
			if (Image.GetPixelFormatSize(bmp.PixelFormat) < 32)
				return bmp;

			BitmapData bmpData;
			Rectangle rect;
			rect = new Rectangle(0, 0, bmp.Width, bmp.Height);

			bmpData = bmp.LockBits(rect, ImageLockMode.ReadOnly, bmp.PixelFormat);

			Bitmap dstBitmap = new Bitmap(bmpData.Width, bmpData.Height, bmpData.Stride,
				PixelFormat.Format32bppArgb, bmpData.Scan0);

			// Set at the first pixel whose alpha lies strictly between 0 and 255, such as 128.
			// Fully opaque (255) or fully clear (0) pixels leave it false.
			bool err = false;
			for (int y = 0; y <= bmpData.Height - 1; y++)
			{
				for (int x = 0; x <= bmpData.Width - 1; x++)
				{
					//alpha result = Bits: 24-32
					Color AlphaVal = Color.FromArgb(Marshal.ReadInt32(bmpData.Scan0,
						bmpData.Stride * y + 4 * x));
					if (AlphaVal.A > 0 & AlphaVal.A < 255)
					{
						err = true;
						break;
					}
				}
				if (err)
					break;
			}
			Bitmap alphaCopy = null;
			// The ARGB wrapper shares the locked buffer, so it is copied before UnlockBits
			// releases that memory.
			if (err)
				alphaCopy = new Bitmap(dstBitmap);
			bmp.UnlockBits(bmpData);

			if (!err)
				return new Bitmap(bmp);

			return alphaCopy;
		}
		#endregion

		#region Import Icon
		//function provides icon extraction support from an imagelist, use this to stop shell32.dll (folder) icon wars
		//hook into the users DLL functions
		[DllImport("comctl32.dll", EntryPoint="ImageList_GetIcon")]
		static extern IntPtr ImageList_GetIcon(IntPtr himl, int i, int diFlags);

		[DllImport("user32.dll")]
		static extern bool DestroyIcon(IntPtr hIcon);
		#endregion
	}
}
