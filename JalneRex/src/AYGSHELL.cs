/*
 * Wraps Windows CE shell calls from coredll.dll and aygshell.dll to resolve special-folder paths,
 * fetch shell icons for files and folders, and request a reboot. Each icon method builds an
 * SHGetFileInfo flag set from an IconSize and reads the icon handle from the filled SHFILEINFO. It
 * then clones that handle into a managed Icon and destroys the native one, so the caller owns the
 * returned Icon.
 */
using System;
using System.Runtime.InteropServices;

namespace JalneRex
{
	public class AYGSHELL
	{
		public const Int32 CSIDL_MY_DOCUMENTS = 5;
		public const Int32 CSIDL_MY_PICTURES = 39;
		public const Int32 CSIDL_PROGRAM_FILES = 38;
		public const Int32 CSIDL_PROGRAMS = 2;
		public const Int32 CSIDL_WINDOWS = 36;
	
		private const Int32 MAX_PATH = 256;
		private const Int32 FILE_ATTRIBUTE_DIRECTORY = 16;
		private const Int32 FILE_ATTRIBUTE_NORMAL = 128;
	
		/// <summary>
		/// Used only in comparisons inside the icon methods; these numeric values are never passed
		/// to native code.
		/// </summary>
		public enum IconSize
		{
			 
			System = 2,
			Large = 1,
			Small = 0
		}
		/// <summary>
		/// SHGetFileInfo fills this in place; the icon methods read only hIcon, and the marshalled
		/// size of this layout is passed as cbFileInfo.
		/// </summary>
		[StructLayout(LayoutKind.Sequential)]
			public struct SHFILEINFO 
		{

			public IntPtr hIcon;
			public Int32 iIcon;
			public Int32 dwAttributes;

			[MarshalAs(UnmanagedType.ByValTStr, SizeConst=MAX_PATH)] 
			public string szDisplayName;
			[MarshalAs(UnmanagedType.ByValTStr, SizeConst=80)]
			public string szTypeName;

		}
		[Flags]
		public enum SHGetFileInfoConstants
		{
			SHGFI_ICON=0x100,
			SHGFI_DISPLAYNAME=0x200,
			SHGFI_TYPENAME=0x400,
			SHGFI_ATTRIBUTES=0x800,
			SHGFI_ICONLOCATION=0x1000,
			SHGFI_EXETYPE=0x2000,
			SHGFI_SYSICONINDEX=0x4000,
			SHGFI_LINKOVERLAY=0x8000,
			SHGFI_SELECTED=0x10000,
			SHGFI_ATTR_SPECIFIED=0x20000,
			SHGFI_LARGEICON=0x0,
			SHGFI_SMALLICON=0x1,
			SHGFI_OPENICON=0x2,
			SHGFI_SHELLICONSIZE=0x4,
			SHGFI_PIDL=0x8,
			SHGFI_USEFILEATTRIBUTES=0x10,
			SHGFI_ADDOVERLAYS     = 0x000000020,     // apply the appropriate overlays
			SHGFI_OVERLAYINDEX    = 0x000000040,     // Get the index of the overlay  
		}

		[DllImport("coredll.dll", CharSet=CharSet.Auto)]
		public static extern bool DestroyIcon(System.IntPtr handle);

		[DllImport("coredll.dll")]
		public static extern IntPtr  SHGetFileInfo(string pszPath, Int32 dwFileAttributes, ref SHFILEINFO psfi,  uint cbFileInfo, uint uFlags);

		[DllImport("coredll.dll", CharSet=CharSet.Unicode)]
		public static extern Int32 SHGetSpecialFolderPath(Int32 hwndOwner, string lpszPath, Int32 nFolder, Int32 fCreate);

        


        #region Reset
        const Int32 EWX_REBOOT = 2;
        [DllImport("aygshell.dll")]
        private static extern bool ExitWindowsEx(Int32 uFlags, Int32 dwReserved);


        //To Soft Reset
        public static void SoftReset()
        {
            // The return value is ignored, so a refused reboot goes unnoticed.
            AYGSHELL.ExitWindowsEx(EWX_REBOOT, 0);
        }
        #endregion

        #region Drawing.Icon
        /// <summary>
        /// Passes a 255-space string as lpszPath, removes NUL characters from it and trims the
        /// leftover padding before appending a backslash. The native result is ignored, so if
        /// nothing is written into the buffer the method returns a lone backslash.
        /// </summary>
        public static string GetSpecialFolder(Int32 sFolder)
		{
			string special = new string(' ',255);
			SHGetSpecialFolderPath(0, special, sFolder, 0);
			special =special.Replace("\0","");
			special=special.Trim();
			return (special + @"\");
		}
		public static System.Drawing.Icon GetFolderIconImage(string folder, IconSize iconSize)
		{

			SHFILEINFO shinfo = new SHFILEINFO();
			SHGetFileInfoConstants flags = SHGetFileInfoConstants.SHGFI_ICON ;
			// Small gives 0x100 | 0x1 = 0x101, System gives 0x100 | 0x4 = 0x104, and Large keeps
			// SHGFI_ICON alone at 0x100.
			if (iconSize == IconSize.Small)
				flags = flags | SHGetFileInfoConstants.SHGFI_SMALLICON;
			else
				if (iconSize == IconSize.Large)
					flags = flags;
				else
					if (iconSize == IconSize.System)
						flags = flags | SHGetFileInfoConstants.SHGFI_SHELLICONSIZE;

			// FILE_ATTRIBUTE_DIRECTORY is passed as the attribute value; the return value is not
			// checked, so hIcon is used as the call left it.
			SHGetFileInfo(folder, FILE_ATTRIBUTE_DIRECTORY, ref shinfo,
				(uint)Marshal.SizeOf(shinfo), (uint)flags);


			// The clone owns its own copy, so the shell's handle can be destroyed.
			System.Drawing.Icon image = (System.Drawing.Icon)System.Drawing.Icon.FromHandle(shinfo.hIcon).Clone();
			DestroyIcon(shinfo.hIcon);
			return image;

		}

		/// <summary>
		/// Follows the same steps as GetFolderIconImage, but passes zero as the file attributes.
		/// </summary>
		public static System.Drawing.Icon GetIconImage(string file, IconSize iconSize)
		{
			
			SHFILEINFO shinfo = new SHFILEINFO();
			SHGetFileInfoConstants flags = SHGetFileInfoConstants.SHGFI_ICON ;
			if (iconSize == IconSize.Small)
				flags = flags | SHGetFileInfoConstants.SHGFI_SMALLICON;
			else
				if (iconSize == IconSize.System)
					flags = flags | SHGetFileInfoConstants.SHGFI_SHELLICONSIZE;

			// SHGFI_ICON alone, for IconSize.Large, requests the large icon.
			SHGetFileInfo(file, 0, ref shinfo,
				(uint)Marshal.SizeOf(shinfo), (uint)flags);


			System.Drawing.Icon image = (System.Drawing.Icon)System.Drawing.Icon.FromHandle(shinfo.hIcon).Clone();
			DestroyIcon(shinfo.hIcon);
			return image;

		}


	    #endregion
	}
}
