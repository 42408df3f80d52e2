/*
 * Lists Win32 window style bits as a uint enum, because WS_POPUP uses the top bit 0x80000000,
 * which a signed int cannot hold. The later members are aliases of, or OR-combinations of, the
 * single bits above them.
 */
#region Using directives


#endregion

namespace Crownwood.Magic.Win32
{
	public enum WindowStyles : uint
	{
		WS_OVERLAPPED		= 0x00000000,
		WS_POPUP			= 0x80000000,
		WS_CHILD			= 0x40000000,
		WS_MINIMIZE			= 0x20000000,
		WS_VISIBLE			= 0x10000000,
		WS_DISABLED			= 0x08000000,
		WS_CLIPSIBLINGS		= 0x04000000,
		WS_CLIPCHILDREN		= 0x02000000,
		WS_MAXIMIZE			= 0x01000000,
		/// <summary>
		/// Two bits combined: WS_BORDER 0x00800000 | WS_DLGFRAME 0x00400000 = 0x00C00000.
		/// </summary>
		WS_CAPTION			= 0x00C00000,
		WS_BORDER			= 0x00800000,
		WS_DLGFRAME			= 0x00400000,
		WS_VSCROLL			= 0x00200000,
		WS_HSCROLL			= 0x00100000,
		WS_SYSMENU			= 0x00080000,
		WS_THICKFRAME		= 0x00040000,
		WS_GROUP			= 0x00020000,
		WS_TABSTOP			= 0x00010000,

		/// <summary>
		/// This has the same bit as WS_GROUP, and WS_MAXIMIZEBOX has the same bit as WS_TABSTOP, so
		/// value comparisons and ToString cannot tell these pairs apart.
		/// </summary>
		WS_MINIMIZEBOX		= 0x00020000,
		WS_MAXIMIZEBOX		= 0x00010000,

		WS_TILED			= WS_OVERLAPPED,
		WS_ICONIC			= WS_MINIMIZE,
		WS_SIZEBOX			= WS_THICKFRAME,

		WS_POPUPWINDOW  = WS_POPUP | WS_BORDER | WS_SYSMENU,

		WS_OVERLAPPEDWINDOW	= (WS_OVERLAPPED | WS_CAPTION | WS_SYSMENU | WS_THICKFRAME | WS_MINIMIZEBOX | WS_MAXIMIZEBOX),
		WS_TILEDWINDOW		= (WS_OVERLAPPED | WS_CAPTION | WS_SYSMENU | WS_THICKFRAME | WS_MINIMIZEBOX | WS_MAXIMIZEBOX),
		WS_CHILDWINDOW		= (WS_CHILD),

	}
}
