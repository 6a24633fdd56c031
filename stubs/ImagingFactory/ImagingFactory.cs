// Stand-in for the phone's imaging factory (COM class ImagingFactory): not on this machine.
// The widgets create it with CreateObject("Imaging.ImagingFactory"); it reads pictures with
// System.Drawing and draws them onto the caller's hdc.
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Runtime.InteropServices;
using JalneRex;

namespace Imaging
{
	[ProgId("Imaging.ImagingFactory")]
	public class ImagingFactory : IImagingFactory
	{
		public uint CreateImageFromStream()
		{
			throw new NotSupportedException();
		}

		public uint CreateImageFromFile(string filename, out IImage image)
		{
			// Through a FileStream, so MONO_IOMAP maps the widgets' backslash paths.
			using (FileStream stream = new FileStream(filename, FileMode.Open, FileAccess.Read))
				image = new Image(new Bitmap(stream));
			return 0;
		}
	}

	public class Image : IImage
	{
		private readonly Bitmap bitmap;

		public Image(Bitmap bitmap)
		{
			this.bitmap = bitmap;
		}

		public uint GetImageInfo(out ImageInfo info)
		{
			info = new ImageInfo();
			info.Width = (uint)bitmap.Width;
			info.Height = (uint)bitmap.Height;
			return 0;
		}

		// dstRect is a native RECT: X and Y are left and top, Width and Height are right and bottom.
		public uint Draw(IntPtr hdc, ref Rectangle dstRect, IntPtr NULL)
		{
			using (Graphics g = Graphics.FromHdc(hdc))
			{
				g.InterpolationMode = InterpolationMode.NearestNeighbor;
				g.PixelOffsetMode = PixelOffsetMode.Half;
				g.DrawImage(bitmap, Rectangle.FromLTRB(dstRect.X, dstRect.Y, dstRect.Width, dstRect.Height));
			}
			return 0;
		}

		public uint GetPhysicalDimension(out Size size) { throw new NotSupportedException(); }
		public uint SetImageFlags(uint flags) { throw new NotSupportedException(); }
		public uint PushIntoSink() { throw new NotSupportedException(); }
		public uint GetThumbnail(uint thumbWidth, uint thumbHeight, out IImage thumbImage) { throw new NotSupportedException(); }
	}
}
