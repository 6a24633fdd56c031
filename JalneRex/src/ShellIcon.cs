/*
 * Loads shell icons for files and lists the icon resources of a module. GetSmallIcon and
 * GetLargeIcon differ only in whether SHGFI_SMALLICON is OR'd into the flags, and both return a
 * cloned managed Icon after destroying the native handle through AYGSHELL. EnumResources loads a
 * library as data and enumerates its RT_ICON entries through the EnumRes callback. The entry names
 * are left in the static iconNames list, with GET_RESOURCE_NAME turning each one into text.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Collections;

namespace JalneRex
{
	public class ShellIcon
	{
		/// <summary>
		/// EnumResourceNames invokes this once per resource; returning false stops the enumeration.
		/// </summary>
		public delegate bool EnumResNameDelegate(IntPtr hModule, IntPtr lpszType, IntPtr lpszName, IntPtr lParam);

		public const uint RT_CURSOR =			1;
		public const uint RT_BITMAP =			2;
		public const uint RT_ICON =				3;
		public const uint RT_MENU =				4;
		public const uint RT_DIALOG =			5;
		public const uint RT_STRING =			6;
		public const uint RT_FONTDIR =			7;
		public const uint RT_FONT =				8;
		public const uint RT_ACCELERATOR =		9;
		public const uint RT_RCDATA =			16;
		public const uint RT_MESSAGETABLE =			17;
		public const uint LOAD_LIBRARY_AS_DATAFILE =	0x00000002;

		public enum ImageType : int
		{
			Bitmap = 0,
			Icon = 1,
			Cursor = 2,
			EnhMetafile = 3
		}

		public enum LoadImageFlags : int
		{
			DefaultColor = 0x00000000,
			Monochrome = 0x00000001,
			Color = 0x00000002,
			CopyReturnOriginal = 0x00000004,
			CopyDeleteOriginal = 0x00000008,
			LoadFromFile = 0x00000010,
			LoadTransparent = 0x00000020,
			DefaultSize = 0x00000040,
			VgaColor = 0x00000080,
			LoadMap3DColors = 0x00001000,
			CreateDibSection = 0x00002000,
			CopyFromResource = 0x00004000,
			Shared = 0x00008000
		}

		public const uint SHGFI_ICON =0x000000100;
		public const uint SHGFI_LARGEICON =0x000000000;
		public const uint SHGFI_SMALLICON =0x000000001;

		public struct SHFILEINFO
		{
			public IntPtr hIcon;
			public IntPtr iIcon;
			public uint dwAttributes;
			[MarshalAs(UnmanagedType.ByValTStr, SizeConst=260)]
			public string szDisplayName;
			[MarshalAs(UnmanagedType.ByValTStr, SizeConst=80)]
			public string szTypeName;
		}

		public const int HWND_TOP =0;
		public const int HWND_BOTTOM =1;
		public const int HWND_TOPMOST =-1;
		public const int HWND_NOTOPMOST =-2;



		[DllImport("coredll.dll", SetLastError=true)]
		public static extern IntPtr LoadLibraryEx(string lpFileName, IntPtr hFile, uint dwFlags);

		[DllImport("coredll.dll", SetLastError=true)]
		public static extern bool FreeLibrary(IntPtr hModule);

		[DllImport("coredll.dll", EntryPoint="EnumResourceNames", SetLastError=true, CharSet=CharSet.Auto)]
		public static extern bool EnumResourceNamesWithName(IntPtr hModule, string lpszType, EnumResNameDelegate lpEnumFunc, IntPtr lParam);
	  
		[DllImport("coredll.dll", EntryPoint="EnumResourceNames", SetLastError =true, CharSet=CharSet.Unicode)]
		public static extern bool EnumResourceNamesWithID(IntPtr hModule, uint lpszType, EnumResNameDelegate lpEnumFunc, IntPtr lParam);

		[DllImport("coredll.dll", SetLastError=true, CharSet=CharSet.Auto)]
		public static extern IntPtr LoadImage([In] IntPtr hinst, [In] string lpszName, [In] ImageType uType, [In] int cxDesired, [In] int cyDesired, [In] LoadImageFlags fuLoad);

		
		[DllImport("coredll.dll")]
		public static extern IntPtr SHGetFileInfo(string pszPath, uint dwFileAttributes,ref SHFILEINFO psfi,  uint cbSizeFileInfo, uint uFlags);

        [DllImport("coredll.dll")]
        public static extern IntPtr SHLoadImageResource(IntPtr hinst, uint uIdImageFile);

		#region Declarations

		/// <summary>
		/// EnumResources and EnumRes share this list: it is null until the first EnumResources call
		/// and is replaced with a fresh list on every call, so names from an earlier module are
		/// dropped.
		/// </summary>
		public static System.Collections.ArrayList iconNames = null;
		#endregion
		public static System.Drawing.Icon GetSmallIcon(string fileName)
		{
			SHFILEINFO shinfo = new SHFILEINFO();

			SHGetFileInfo(fileName, 0, ref shinfo, (uint)Marshal.SizeOf(shinfo),
				SHGFI_ICON | SHGFI_SMALLICON);

			// The icon handle comes from the filled struct, not from the return value. The clone
			// owns its own copy, so the shell's handle can be destroyed.
			Icon image = (Icon)Icon.FromHandle(shinfo.hIcon).Clone();
			AYGSHELL.DestroyIcon(shinfo.hIcon);
			return image;
		}


		/// <summary>
		/// Passes SHGFI_ICON with no size bit; because SHGFI_LARGEICON is zero, this is the
		/// large-icon request.
		/// </summary>
		public static System.Drawing.Icon GetLargeIcon(string fileName)
		{
			SHFILEINFO shinfo = new SHFILEINFO();

			SHGetFileInfo(fileName, 0, ref shinfo, (uint)Marshal.SizeOf(shinfo),
				SHGFI_ICON);

			Icon image = (Icon)Icon.FromHandle(shinfo.hIcon).Clone();
			AYGSHELL.DestroyIcon(shinfo.hIcon);
			return image;

		}

		/// <summary>
		/// Integer resource IDs fit in the low 16 bits of the pointer value, so 0x0065 counts as ID
		/// 101, while any value above 0xFFFF is treated as a string pointer.
		/// </summary>
		public static bool IS_INTRESOURCE(IntPtr value)
		{
			if (((uint)value)> 0xFFFF)
				return false;
			else 
				return true;
		}


		public static uint GET_RESOURCE_ID(IntPtr value)
		{
			if (IS_INTRESOURCE(value))
				return ((uint)value);
			else
				throw new NotSupportedException("value is not an ID!");
		}

		/// <summary>
		/// IDs come back as decimal text such as "101"; otherwise the pointer is read as a
		/// NUL-terminated UTF-16 string while the module is still loaded.
		/// </summary>
		public static string GET_RESOURCE_NAME(IntPtr value)
		{
			if (IS_INTRESOURCE(value))
				return value.ToString();
			else
				return Marshal.PtrToStringUni(value);
		}

		public static void EnumResources(string Library)
		{
			// Loads the module only for resource access; the handle is not checked before
			// enumeration.
			IntPtr hDLL = LoadLibraryEx(Library, IntPtr.Zero, LOAD_LIBRARY_AS_DATAFILE);
			iconNames = new ArrayList();
			// EnumRes runs synchronously for each icon during this call; the result is unused, so
			// a module with no icons leaves iconNames empty.
			if (EnumResourceNamesWithID(hDLL, RT_ICON, new EnumResNameDelegate(EnumRes), IntPtr.Zero))
			{
			}

			// Freeing the module comes after enumeration because EnumRes has already copied each
			// name into a managed string.
			FreeLibrary(hDLL);
		}

		/// <summary>
		/// Appends one name per call and returns true so the enumeration runs to the end; iconNames
		/// must already be allocated.
		/// </summary>
		public static bool EnumRes(IntPtr hModule, IntPtr lpszType, IntPtr lpszName, IntPtr lParam)
		{
			iconNames.Add(GET_RESOURCE_NAME(lpszName));
			return true;
		}

	}
}
