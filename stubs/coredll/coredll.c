/*
 * Stand-in for the phone's coredll.dll and aygshell.dll: only the entry points that the
 * program calls. Windows are the X display's (X window ids as handles, WM_NAME as text,
 * WM_CLASS as class); icons are libgdiplus images, as an HICON is under Mono.
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <X11/Xlib.h>
#include <X11/Xutil.h>

typedef uint16_t WCHAR;

/* libgdiplus, the same library that Mono's System.Drawing uses. */
int GdipCreateBitmapFromFile(const WCHAR *filename, void **bitmap);
int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, void *scan0, void **bitmap);
int GdipCreateHICONFromBitmap(void *bitmap, void **hicon);
int GdipGetImageThumbnail(void *image, unsigned int width, unsigned int height, void **thumb, void *callback, void *data);
int GdipDisposeImage(void *image);
int GdiplusStartup(uintptr_t *token, const void *input, void *output);

/* libgdiplus may not be started yet when an icon is asked for before any System.Drawing call. */
static void gdiplus(void)
{
	static uintptr_t token;
	struct { uint32_t version; void *callback; int suppress_thread, suppress_codecs; } input = { 1, NULL, 0, 0 };
	if (!token)
		GdiplusStartup(&token, &input, NULL);
}

/* The phone's special folders by CSIDL. */
int SHGetSpecialFolderPath(int hwndOwner, WCHAR *path, int folder, int create)
{
	const char *name;
	switch (folder) {
	case 36: name = "\\Windows"; break;
	case 2: name = "\\Windows\\Start Menu\\Programs"; break;
	case 38: name = "\\Program Files"; break;
	case 5: name = "\\My Documents"; break;
	case 39: name = "\\My Documents\\My Pictures"; break;
	default: return 0;
	}
	do *path++ = (WCHAR)*name; while (*name++);
	return 1;
}

/* Windows: the X display. */
static Display *display(void)
{
	static Display *dpy;
	if (!dpy)
		dpy = XOpenDisplay(NULL);
	return dpy;
}

/* The children of w, bottom to top, as XQueryTree gives them. */
static unsigned int children(Window w, Window **list)
{
	Window root, parent;
	unsigned int n = 0;
	*list = NULL;
	if (!display() || !XQueryTree(display(), w, &root, &parent, list, &n))
		return 0;
	return n;
}

int GetWindowText(intptr_t hWnd, char *text, int count)
{
	char *name = NULL;
	int n = 0;
	if (count > 0)
		text[0] = 0;
	if (!hWnd || count <= 0 || !display() || !XFetchName(display(), hWnd, &name) || !name)
		return 0;
	strncpy(text, name, count - 1);
	text[count - 1] = 0;
	n = strlen(text);
	XFree(name);
	return n;
}

int GetClassName(intptr_t hWnd, char *text, int count)
{
	XClassHint hint;
	if (count > 0)
		text[0] = 0;
	if (!hWnd || count <= 0 || !display() || !XGetClassHint(display(), hWnd, &hint))
		return 0;
	strncpy(text, hint.res_class ? hint.res_class : "", count - 1);
	text[count - 1] = 0;
	XFree(hint.res_name);
	XFree(hint.res_class);
	return strlen(text);
}

/* GW_CHILD gives the top child, GW_HWNDNEXT the sibling below. */
intptr_t GetWindow(intptr_t hWnd, unsigned int cmd)
{
	Window *list, root, parent, *siblings;
	unsigned int n, i;
	intptr_t found = 0;
	if (!hWnd || !display())
		return 0;
	if (cmd == 5) {
		n = children(hWnd, &list);
		if (n)
			found = list[n - 1];
		XFree(list);
	} else if (cmd == 2) {
		if (!XQueryTree(display(), hWnd, &root, &parent, &list, &n))
			return 0;
		XFree(list);
		n = children(parent, &siblings);
		for (i = 1; i < n; i++)
			if (siblings[i] == (Window)hWnd)
				found = siblings[i - 1];
		XFree(siblings);
	}
	return found;
}

static int matches(Window w, const char *cls, const char *title)
{
	char text[256];
	if (cls && *cls && (!GetClassName(w, text, sizeof text) || strcmp(text, cls)))
		return 0;
	if (title && *title && (!GetWindowText(w, text, sizeof text) || strcmp(text, title)))
		return 0;
	return 1;
}

/* A top-level window by class and title; an empty or missing one matches any. */
intptr_t FindWindow(const char *cls, const char *title)
{
	Window *list;
	unsigned int n, i;
	intptr_t found = 0;
	if (!display())
		return 0;
	n = children(DefaultRootWindow(display()), &list);
	for (i = n; i > 0 && !found; i--)
		if (matches(list[i - 1], cls, title))
			found = list[i - 1];
	XFree(list);
	return found;
}

/* The window with the input focus, else the top-most mapped top-level window. */
int GetForegroundWindow(void)
{
	Window focus, root, parent, *list;
	XWindowAttributes attr;
	unsigned int n, i;
	int revert;
	if (!display())
		return 0;
	root = DefaultRootWindow(display());
	XGetInputFocus(display(), &focus, &revert);
	while (focus != None && focus != PointerRoot && focus != root) {
		if (!XQueryTree(display(), focus, &root, &parent, &list, &n))
			break;
		XFree(list);
		if (parent == root)
			return (int)focus;
		focus = parent;
	}
	n = children(root, &list);
	for (i = n; i > 0; i--)
		if (XGetWindowAttributes(display(), list[i - 1], &attr) && attr.map_state == IsViewable) {
			focus = list[i - 1];
			XFree(list);
			return (int)focus;
		}
	XFree(list);
	return 0;
}

/* The vibration motor. Only the settings (NLED_SETTINGS_INFO_ID, 2) can be set; the other ids are
 * the count and supports queries, so setting them fails. */
typedef struct { int LedNum, OffOnBlink, TotalCycleTime, OnTime, OffTime, MetaCycleOn, MetaCycleOff; } NLED_SETTINGS_INFO;

int NLedSetDevice(int deviceId, NLED_SETTINGS_INFO *info)
{
	if (deviceId != 2)
		return 0;
	fprintf(stderr, "NLedSetDevice: LED %d %s\n", info->LedNum, info->OffOnBlink ? "on" : "off");
	return 1;
}

int ExitWindowsEx(int flags, int reserved)
{
	fprintf(stderr, "ExitWindowsEx: a restart was asked for\n");
	return 1;
}

int64_t lineOpen(void) { return 0; }
int lineClose(void) { return 0; }

/* Icons: the file's own picture, at its own size or, with size, that many pixels square. */
static void *icon_of(const char *file, int size)
{
	WCHAR path[4096];
	void *bitmap = NULL, *thumb = NULL, *icon = NULL;
	size_t i;
	for (i = 0; file[i] && i < 4095; i++)
		path[i] = (unsigned char)file[i];
	path[i] = 0;
	gdiplus();
	if (GdipCreateBitmapFromFile(path, &bitmap) != 0)
		return NULL;
	if (size && GdipGetImageThumbnail(bitmap, size, size, &thumb, NULL, NULL) == 0) {
		GdipDisposeImage(bitmap);
		bitmap = thumb;
	}
	GdipCreateHICONFromBitmap(bitmap, &icon);
	GdipDisposeImage(bitmap);
	return icon;
}

int DestroyIcon(void *icon)
{
	if (icon)
		GdipDisposeImage(icon);
	return icon != NULL;
}

int ExtractIconEx(const char *file, int index, void **large, void **small, unsigned int count)
{
	void *icon = icon_of(file, 0);
	if (!icon)
		return 0;
	if (large)
		large[0] = icon;
	if (small)
		small[0] = icon_of(file, 0);
	return 1;
}

/* A module handle is the file's path. */
static void *load_library(const char *file)
{
	struct stat st;
	return stat(file, &st) == 0 ? strdup(file) : NULL;
}

void *LoadLibraryEx(const char *file, void *reserved, unsigned int flags) { return load_library(file); }

void *LoadLibraryW(const WCHAR *file)
{
	char path[4096];
	size_t i;
	for (i = 0; file[i] && i < 4095; i++)
		path[i] = (char)file[i];
	path[i] = 0;
	return load_library(path);
}

int FreeLibrary(void *module)
{
	free(module);
	return module != NULL;
}

void *LoadImage(void *module, const char *name, int type, int cx, int cy, int flags)
{
	return icon_of(module ? (const char *)module : name, 0);
}

typedef struct { void *hIcon; } SHFILEINFO;

/* SHGFI_SMALLICON (1) asks for a 16-pixel icon; else a file that is no picture gets a blank 32-pixel one. */
intptr_t SHGetFileInfo(const char *file, unsigned int attributes, SHFILEINFO *info, unsigned int size, unsigned int flags)
{
	struct stat st;
	void *bitmap = NULL;
	int side = flags & 1 ? 16 : 0;
	info->hIcon = NULL;
	if (stat(file, &st) != 0)
		return 0;
	info->hIcon = icon_of(file, side);
	if (!info->hIcon && GdipCreateBitmapFromScan0(side ? side : 32, side ? side : 32, 0, 0x0026200A, NULL, &bitmap) == 0) {
		GdipCreateHICONFromBitmap(bitmap, &info->hIcon);
		GdipDisposeImage(bitmap);
	}
	return 1;
}

/* RT_ICON of an .ico file: one id per image in its header. */
typedef int (*EnumResNameProc)(void *module, intptr_t type, intptr_t name, intptr_t param);

int EnumResourceNames(void *module, intptr_t type, EnumResNameProc proc, intptr_t param)
{
	unsigned char header[6];
	FILE *f;
	int count, id;
	if (!module || type != 3 || !(f = fopen(module, "rb")))
		return 0;
	count = fread(header, 1, 6, f) == 6 && header[0] == 0 && header[1] == 0 && header[2] == 1 && header[3] == 0 ? header[4] | header[5] << 8 : 0;
	fclose(f);
	for (id = 1; id <= count; id++)
		if (!proc(module, type, id, param))
			break;
	return count > 0;
}
