using System;
using System.Runtime.InteropServices;

namespace JalneRex
{
	#region AlphaFormat
	/// <summary>
	/// Indicates whether the source bitmap has a per-pixel alpha channel.
	/// </summary>
	public enum AlphaFormat : byte
	{

		/// <summary>
		/// Needed when the source bitmap has its own alpha channel; without it every pixel shares
		/// SourceConstantAlpha.
		/// </summary>
		AC_SRC_ALPHA = 0x01, //If this member is specified, the source bitmap supplies an alpha channel. Per-pixel alpha values come from the alpha values of each pixel in the bitmap.
	};
	#endregion

	#region BlendFlags
	/// <summary>
	/// Can be specified in the BlendFlags member of BLENDFUNCTION.
	/// </summary>
	public enum BlendFlags : byte
	{
		/// <summary>
		/// Any nonzero value in the BlendFlags field is not allowed.
		/// </summary>
		Zero = 0x00, //Must be 0.
	};
	#endregion

	#region BlendOperation
	/// <summary>
	/// Can be specified in the BlendOp member of BLENDFUNCTION.
	/// </summary>
	public enum BlendOperation : byte
	{
		AC_SRC_OVER = 0x00, //Only the source bitmap can be blended with the destination surface alpha.
	};
	#endregion

	#region SourceConstantAlpha
	/// <summary>
	/// Blend value to use.
	/// This value is interpreted the same as Windows blend operations:
	/// 0 for Transparent, 255 for Opaque.
	/// </summary>
	public enum SourceConstantAlpha : byte
	{
		/// <summary>
		/// 0 leaves the destination unchanged; values between 0 and 255 mix source and destination
		/// in proportion.
		/// </summary>
		Transparent = 0, // Fully transparent.
		Opaque = 255 // Mixing with the source bitmap.
	};
	#endregion

	#region BlendFunction
	/// <summary>
	/// Used to control alpha blending operations via the AlphaBlend function.
	/// The SourceConstantAlpha and AlphaFormat members indicate which operation to perform.
	/// </summary>
	public struct BlendFunction
	{
		/// <summary>
		/// The field order is the native layout AlphaBlend reads, four single bytes; reordering
		/// these breaks every blend call.
		/// </summary>
		public byte BlendOp;
		public byte BlendFlags;
		public byte SourceConstantAlpha;
		public byte AlphaFormat;
	};
	#endregion

	#region RECT
	///<summary>         
	///RECT structure, contains rectanglular dimensions.             
	///</summary>         
	public struct RECT
	{
		public int Left;
		public int Top;
		public int Right;
		public int Bottom;
	}
	#endregion

	#region PixelFormatID
	/// <summary>
	/// Each format packs an index in the low byte, the bits per pixel in the second byte, and flag
	/// bits above; 32bppARGB is 10 | 32&lt;&lt;8 | Alpha | GDI | Canonical = 0x0026200A.
	/// </summary>
	public enum PixelFormatID
	{
		PixelFormatIndexed = 0x00010000,    // Indexes into a palette
		PixelFormatGDI = 0x00020000,    // Is a GDI-compatible format
		PixelFormatAlpha = 0x00040000,    // Has an alpha component
		PixelFormatPAlpha = 0x00080000,    // Pre-multiplied alpha
		PixelFormatExtended = 0x00100000,    // Extended color 16 bits/channel
		PixelFormatCanonical = 0x00200000,
		/// <summary>
		/// Undefined and DontCare share the value 0, so they cannot be told apart after a round
		/// trip.
		/// </summary>
		PixelFormatUndefined = 0,
		PixelFormatDontCare = 0,

		PixelFormat1bppIndexed = (1 | (1 << 8) | PixelFormatIndexed | PixelFormatGDI),
		PixelFormat4bppIndexed = (2 | (4 << 8) | PixelFormatIndexed | PixelFormatGDI),
		PixelFormat8bppIndexed = (3 | (8 << 8) | PixelFormatIndexed | PixelFormatGDI),
		PixelFormat16bppRGB555 = (5 | (16 << 8) | PixelFormatGDI),
		PixelFormat16bppRGB565 = (6 | (16 << 8) | PixelFormatGDI),
		PixelFormat16bppARGB1555 = (7 | (16 << 8) | PixelFormatAlpha | PixelFormatGDI),
		PixelFormat24bppRGB = (8 | (24 << 8) | PixelFormatGDI),
		PixelFormat32bppRGB = (9 | (32 << 8) | PixelFormatGDI),
		PixelFormat32bppARGB = (10 | (32 << 8) | PixelFormatAlpha | PixelFormatGDI | PixelFormatCanonical),
		PixelFormat32bppPARGB = (11 | (32 << 8) | PixelFormatAlpha | PixelFormatPAlpha | PixelFormatGDI),
		PixelFormat48bppRGB = (12 | (48 << 8) | PixelFormatExtended),
		PixelFormat64bppARGB = (13 | (64 << 8) | PixelFormatAlpha | PixelFormatCanonical | PixelFormatExtended),
		PixelFormat64bppPARGB = (14 | (64 << 8) | PixelFormatAlpha | PixelFormatPAlpha | PixelFormatExtended),
		/// <summary>
		/// This is a count of format indexes, not a packed format, and compares only with the low
		/// byte of a value.
		/// </summary>
		PixelFormatMax = 15
	};
	#endregion

	public enum BufferDisposalFlag
	{
		BufferDisposalFlagNone = 0,
		BufferDisposalFlagGlobalFree = 1,
		BufferDisposalFlagCoTaskMemFree = 2,
		BufferDisposalFlagUnmapView = 3
	};

	public enum InterpolationHint
	{
		InterpolationHintDefault = 0,
		InterpolationHintNearestNeighbor = 1,
		InterpolationHintBilinear = 2,
		InterpolationHintAveraging = 3,
		InterpolationHintBicubic = 4
	};

	/// <summary>
	/// Stride may be negative for bottom-up images, so walk rows from Scan0 using Stride rather
	/// than Width times bytes per pixel.
	/// </summary>
	public struct BitmapData
	{
		public uint Width;
		public uint Height;
		public int Stride;
		public PixelFormatID PixelFormat;
		public IntPtr Scan0;
		public IntPtr Reserved;
	};

	/// <summary>
	/// The native imaging ImageInfo layout in full; GetImageInfo writes every field.
	/// </summary>
	public struct ImageInfo
	{
		public Guid RawDataFormat;
		public PixelFormatID PixelFormat;
		public uint Width;
		public uint Height;
		public uint TileWidth;
		public uint TileHeight;
		public double Xdpi;
		public double Ydpi;
		public uint Flags;
	};

	#region ComImport Interface
	/// <summary>
	/// The method order must match the native vtable; only the slots up to CreateImageFromFile
	/// are declared.
	/// </summary>
	[ComImport]
	[ComVisible(true)]
	[Guid("327ABDA7-072B-11D3-9D7B-0000F81EF32E")]
	[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IImagingFactory
	{
		uint CreateImageFromStream();

		uint CreateImageFromFile(string filename, out IImage image);
	};

	/// <summary>
	/// The method order must match the native vtable exactly; inserting, removing or reordering a
	/// method calls the wrong slot.
	/// </summary>
	[ComImport]
	[ComVisible(true)]
	[Guid("327ABDA9-072B-11D3-9D7B-0000F81EF32E")]
	[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IImage
	{
		//
		// Returns the size of the image, in printers device units (i.e. 1/300th inch).
		//
		uint GetPhysicalDimension(out System.Drawing.Size size);

		//
		// Returns a structure of ImageInfo.
		//
		uint GetImageInfo(out ImageInfo info);

		//
		// Used by a decoder to set image flags (e.g. scalable).
		//
		uint SetImageFlags(uint flags);

		//
		// Draw this image to the specified dstRect rectangle area.
		//
		uint Draw(IntPtr hdc, ref System.Drawing.Rectangle dstRect, IntPtr NULL);

		//
		// RESERVED.
		//
		uint PushIntoSink();

		//
		// This is equivalent to GDI+ Image::GetThumbnailImage().
		//
		uint GetThumbnail(
			uint thumbWidth,
			uint thumbHeight,
			out IImage thumbImage);
	};
	#endregion

}
