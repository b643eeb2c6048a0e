/*
 * Stand-in for the Windows gdi32.dll, user32.dll and kernel32.dll entries that MapMarket's
 * assemblies P/Invoke (GaldaTix.Win32.Gdi32/User32/Kernel32, DcHandle, BitmapHandle,
 * SingleInstance, WheelDispatcher, FocusDispatcher, ImageFast, MemoryMappedFile and the
 * Declares of Market_lib). Mono's dllmap files beside the assemblies send those names here.
 *
 * GDI draws over libgdiplus: under Mono Graphics.GetHdc() hands out the libgdiplus GpGraphics
 * and Bitmap.GetHbitmap() a GpBitmap, so an HBITMAP here is a GpBitmap and an HDC is a
 * GpGraphics. A memory DC is a GpGraphics on a shared 1x1 bitmap (so Graphics.FromHdc accepts
 * it) listed in a table that remembers the bitmap selected into it and its stretch mode.
 * Graphics.FromHdc draws on the image a GpGraphics names, so SelectObject names the selected
 * bitmap there too.
 * Window-manager calls answer plainly, but for the pointer and the window under it (Xlib) and
 * SendMessage (the WinForms window's procedure); file mappings go over mmap.
 * Failures put the Windows error code in errno, which Mono reports as the last Win32 error.
 */
#define _FILE_OFFSET_BITS 64
#include <dlfcn.h>
#include <errno.h>
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>
#include <sys/stat.h>
#include <unistd.h>

typedef void *GpImage;
typedef void *GpGraphics;
typedef void *GpRegion;
typedef struct { int X, Y, Width, Height; } GpRect;
typedef struct { int32_t left, top, right, bottom; } RECT;
typedef struct { int32_t x, y; } POINT;

/* The few libgdiplus entries used (GDI+ flat API). */
int GdipCreateBitmapFromScan0(int w, int h, int stride, int format, void *scan0, GpImage *bmp);
int GdipCloneBitmapAreaI(int x, int y, int w, int h, int format, GpImage src, GpImage *dst);
int GdipGetImageGraphicsContext(GpImage image, GpGraphics *g);
int GdipDeleteGraphics(GpGraphics g);
int GdipDisposeImage(GpImage image);
int GdipGetImageWidth(GpImage image, unsigned *w);
int GdipGetImageHeight(GpImage image, unsigned *h);
int GdipGetImagePixelFormat(GpImage image, int *format);
int GdipDrawImageRectRectI(GpGraphics g, GpImage image, int dx, int dy, int dw, int dh,
	int sx, int sy, int sw, int sh, int unit, void *attr, void *abort, void *data);
int GdipSetCompositingMode(GpGraphics g, int mode);
int GdipGetInterpolationMode(GpGraphics g, int *mode);
int GdipSetInterpolationMode(GpGraphics g, int mode);
int GdipGetDC(GpGraphics g, void **hdc);
int GdipReleaseDC(GpGraphics g, void *hdc);
int GdipSetEmpty(GpRegion r);
int GdipCombineRegionRectI(GpRegion r, const GpRect *rect, int combine);

/* The few Xlib entries used. */
void *XOpenDisplay(const char *name);
unsigned long XDefaultRootWindow(void *d);
int XTranslateCoordinates(void *d, unsigned long src, unsigned long dst, int x, int y, int *dx, int *dy, unsigned long *child);
int XQueryPointer(void *d, unsigned long w, unsigned long *root, unsigned long *child, int *rx, int *ry, int *wx, int *wy, unsigned *mask);

#define FORMAT_32RGB 0x00022009
#define UNIT_PIXEL 2
#define COMPOSITE_COPY 1
#define INTERP_HQ_BILINEAR 6
#define INTERP_NEAREST 5
#define SRCCOPY 0x00CC0020
#define HALFTONE 4
#define ERROR_INVALID_HANDLE 6
#define ERROR_NOT_ENOUGH_MEMORY 8
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INVALID_WINDOW_HANDLE 1400

#define FAIL(code, ret) do { errno = (code); return ret; } while (0)

/* ------------------------------------------------------------------ gdi32: DCs and bitmaps */

typedef struct Dc { GpGraphics g; GpImage bitmap; int stretch; struct Dc *next; } Dc;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static Dc *dcs;
static GpImage stock;		/* the 1x1 bitmap every new memory DC holds, never deleted */
static GpGraphics screen;	/* what GetDC answers */

/* libgdiplus keeps a bitmap's GpGraphics' image in a field of its own; its place is found once, as
   the word of a graphics on the stock bitmap that holds the stock bitmap (a new memory DC's, first). */
static void set_image(GpGraphics g, GpImage bitmap)
{
	static int slot = -1;
	void **word = g;
	int i;
	for (i = 0; slot < 0 && i < 32; i++)
		if (word[i] == stock)
			slot = i;
	if (slot >= 0)
		word[slot] = bitmap;
}

static Dc *find_dc(void *hdc)
{
	Dc *d;
	pthread_mutex_lock(&lock);
	for (d = dcs; d && d->g != hdc; d = d->next);
	pthread_mutex_unlock(&lock);
	return d;
}

void *CreateCompatibleDC(void *hdc)
{
	Dc *d = calloc(1, sizeof(Dc));
	(void)hdc;
	pthread_mutex_lock(&lock);
	if (!stock)
		GdipCreateBitmapFromScan0(1, 1, 0, FORMAT_32RGB, NULL, &stock);
	if (!d || !stock || GdipGetImageGraphicsContext(stock, &d->g) != 0) {
		pthread_mutex_unlock(&lock);
		free(d);
		FAIL(ERROR_NOT_ENOUGH_MEMORY, NULL);
	}
	d->bitmap = stock;
	set_image(d->g, stock);
	d->stretch = 1; /* BLACKONWHITE */
	d->next = dcs;
	dcs = d;
	pthread_mutex_unlock(&lock);
	errno = 0;
	return d->g;
}

int DeleteDC(void *hdc)
{
	Dc **p, *d = NULL;
	pthread_mutex_lock(&lock);
	for (p = &dcs; *p; p = &(*p)->next)
		if ((*p)->g == hdc) {
			d = *p;
			*p = d->next;
			break;
		}
	pthread_mutex_unlock(&lock);
	if (!d)
		FAIL(ERROR_INVALID_HANDLE, 0);
	GdipDeleteGraphics(d->g);
	free(d);
	errno = 0;
	return 1;
}

void *GetDC(void *hwnd)
{
	(void)hwnd;
	if (!screen)
		screen = CreateCompatibleDC(NULL);
	return screen;
}

void *CreateCompatibleBitmap(void *hdc, int width, int height)
{
	GpImage bmp = NULL;
	(void)hdc;
	if (width <= 0 || height <= 0 || GdipCreateBitmapFromScan0(width, height, 0, FORMAT_32RGB, NULL, &bmp) != 0)
		FAIL(ERROR_INVALID_PARAMETER, NULL);
	errno = 0;
	return bmp;
}

void *SelectObject(void *hdc, void *obj)
{
	Dc *d = find_dc(hdc);
	void *old;
	if (!d || !obj)
		FAIL(ERROR_INVALID_HANDLE, NULL);
	old = d->bitmap;
	d->bitmap = obj;
	set_image(d->g, obj);
	errno = 0;
	return old;
}

int DeleteObject(void *obj)
{
	Dc *d;
	if (!obj)
		FAIL(ERROR_INVALID_HANDLE, 0);
	if (obj == stock)
		return 1;
	pthread_mutex_lock(&lock);
	for (d = dcs; d && d->bitmap != obj; d = d->next);
	pthread_mutex_unlock(&lock);
	if (d) /* still selected into a DC, as GDI refuses too */
		FAIL(ERROR_INVALID_PARAMETER, 0);
	GdipDisposeImage(obj);
	errno = 0;
	return 1;
}

int GetObject(void *obj, int size, void *out)
{
	struct { int32_t bmType, bmWidth, bmHeight, bmWidthBytes; uint16_t bmPlanes, bmBitsPixel; void *bmBits; } bm;
	unsigned w, h;
	if (!obj || GdipGetImageWidth(obj, &w) != 0 || GdipGetImageHeight(obj, &h) != 0)
		FAIL(ERROR_INVALID_HANDLE, 0);
	if (!out)
		return sizeof bm;
	if (size < (int)sizeof bm)
		FAIL(ERROR_INVALID_PARAMETER, 0);
	memset(&bm, 0, sizeof bm);
	bm.bmWidth = w;
	bm.bmHeight = h;
	bm.bmWidthBytes = w * 4;
	bm.bmPlanes = 1;
	bm.bmBitsPixel = 32;
	memcpy(out, &bm, sizeof bm);
	errno = 0;
	return sizeof bm;
}

int SetStretchBltMode(void *hdc, int mode)
{
	Dc *d = find_dc(hdc);
	int old = d ? d->stretch : 1;
	if (mode < 1 || mode > HALFTONE)
		FAIL(ERROR_INVALID_PARAMETER, 0);
	if (d)
		d->stretch = mode;
	errno = 0;
	return old;
}

/* A copy of bmp's rectangle framed by its edge pixels: smoothed, libgdiplus fades the edge of a
   source rectangle into the transparency beyond it (lines at the seams of tiles drawn side by
   side), where GDI's halftone repeats the edge pixels. The rectangle is drawn shifted a pixel
   each way, then in place. */
static GpImage framed(GpImage bmp, int sx, int sy, int sw, int sh)
{
	GpImage f = NULL;
	GpGraphics g;
	int i;
	if (GdipCreateBitmapFromScan0(sw + 2, sh + 2, 0, FORMAT_32RGB, NULL, &f) != 0)
		return NULL;
	if (GdipGetImageGraphicsContext(f, &g) != 0) {
		GdipDisposeImage(f);
		return NULL;
	}
	GdipSetCompositingMode(g, COMPOSITE_COPY);
	for (i = 5; i < 14; i++)
		GdipDrawImageRectRectI(g, bmp, i % 9 % 3, i % 9 / 3, sw, sh, sx, sy, sw, sh, UNIT_PIXEL, NULL, NULL, NULL);
	GdipDeleteGraphics(g);
	return f;
}

/* Draws src's rectangle into dst's, copying pixels (SRCCOPY); a memory DC draws into its
   selected bitmap, any other HDC is the GpGraphics it came from, which GetHdc has marked busy
   until its ReleaseDC, so the draw releases and takes it again. */
static int blit(void *hdcDest, int x, int y, int w, int h, void *hdcSrc, int sx, int sy, int sw, int sh, int rop)
{
	Dc *src = find_dc(hdcSrc), *dst = find_dc(hdcDest);
	GpGraphics g = hdcDest;
	GpImage frame;
	int interp = 0, st;
	if (!src || !hdcDest)
		FAIL(ERROR_INVALID_HANDLE, 0);
	if (rop != SRCCOPY)
		FAIL(ERROR_INVALID_PARAMETER, 0);
	if (dst && GdipGetImageGraphicsContext(dst->bitmap, &g) != 0)
		FAIL(ERROR_INVALID_HANDLE, 0);
	if (!dst)
		GdipReleaseDC(g, g);
	GdipGetInterpolationMode(g, &interp);
	/* Source copy on a window's X11 surface stops all later drawing on it (seen with
	   libgdiplus 6.1); there the default blending gives the same pixels for opaque bitmaps. */
	if (dst)
		GdipSetCompositingMode(g, COMPOSITE_COPY);
	GdipSetInterpolationMode(g, (dst ? dst->stretch : 1) == HALFTONE ? INTERP_HQ_BILINEAR : INTERP_NEAREST);
	if (dst && dst->stretch == HALFTONE && (w != sw || h != sh) && (frame = framed(src->bitmap, sx, sy, sw, sh)) != NULL) {
		st = GdipDrawImageRectRectI(g, frame, x, y, w, h, 1, 1, sw, sh, UNIT_PIXEL, NULL, NULL, NULL);
		GdipDisposeImage(frame);
	} else
		st = GdipDrawImageRectRectI(g, src->bitmap, x, y, w, h, sx, sy, sw, sh, UNIT_PIXEL, NULL, NULL, NULL);
	if (dst)
		GdipDeleteGraphics(g);
	else {
		GdipSetInterpolationMode(g, interp);
		GdipGetDC(g, &hdcDest);
	}
	if (st != 0)
		FAIL(ERROR_INVALID_PARAMETER, 0);
	errno = 0;
	return 1;
}

int BitBlt(void *hdcDest, int x, int y, int w, int h, void *hdcSrc, int sx, int sy, int rop)
{
	return blit(hdcDest, x, y, w, h, hdcSrc, sx, sy, w, h, rop);
}

int StretchBlt(void *hdcDest, int x, int y, int w, int h, void *hdcSrc, int sx, int sy, int sw, int sh, int rop)
{
	return blit(hdcDest, x, y, w, h, hdcSrc, sx, sy, sw, sh, rop);
}

static RECT intersect(RECT a, RECT b)
{
	RECT r = { a.left > b.left ? a.left : b.left, a.top > b.top ? a.top : b.top,
		a.right < b.right ? a.right : b.right, a.bottom < b.bottom ? a.bottom : b.bottom };
	if (r.right < r.left) r.right = r.left;
	if (r.bottom < r.top) r.bottom = r.top;
	return r;
}

/* Moves the pixels of scroll (inside clip) of a memory DC's bitmap by dx, dy; the part of
   scroll & clip left uncovered goes to hrgnUpdate (a GpRegion) and its bounds to update. */
int ScrollDC(void *hdc, int dx, int dy, const RECT *scroll, const RECT *clip, GpRegion hrgnUpdate, RECT *update)
{
	Dc *d = find_dc(hdc);
	RECT all = { -0x4000000, -0x4000000, 0x4000000, 0x4000000 };
	RECT s, moved, from;
	GpImage part = NULL;
	GpGraphics g;
	GpRect r;
	if (!d)
		FAIL(ERROR_INVALID_HANDLE, 0);
	s = intersect(scroll ? *scroll : all, clip ? *clip : all);
	moved = (RECT){ s.left + dx, s.top + dy, s.right + dx, s.bottom + dy };
	moved = intersect(moved, clip ? *clip : all);
	from = (RECT){ moved.left - dx, moved.top - dy, moved.right - dx, moved.bottom - dy };
	if (moved.right > moved.left && moved.bottom > moved.top) {
		int fmt = FORMAT_32RGB;
		GdipGetImagePixelFormat(d->bitmap, &fmt);
		if (GdipCloneBitmapAreaI(from.left, from.top, from.right - from.left, from.bottom - from.top, fmt, d->bitmap, &part) != 0
			|| GdipGetImageGraphicsContext(d->bitmap, &g) != 0) {
			if (part)
				GdipDisposeImage(part);
			FAIL(ERROR_INVALID_PARAMETER, 0);
		}
		GdipSetCompositingMode(g, COMPOSITE_COPY);
		GdipDrawImageRectRectI(g, part, moved.left, moved.top, moved.right - moved.left, moved.bottom - moved.top,
			0, 0, moved.right - moved.left, moved.bottom - moved.top, UNIT_PIXEL, NULL, NULL, NULL);
		GdipDeleteGraphics(g);
		GdipDisposeImage(part);
	}
	if (hrgnUpdate) {
		r = (GpRect){ s.left, s.top, s.right - s.left, s.bottom - s.top };
		GdipSetEmpty(hrgnUpdate);
		GdipCombineRegionRectI(hrgnUpdate, &r, 2 /* Union */);
		r = (GpRect){ moved.left, moved.top, moved.right - moved.left, moved.bottom - moved.top };
		GdipCombineRegionRectI(hrgnUpdate, &r, 4 /* Exclude */);
	}
	if (update) {
		/* Bounds of s minus moved: all of s unless moved spans it along one axis. */
		*update = s;
		if (moved.right <= moved.left || moved.bottom <= moved.top)
			;
		else if (moved.top <= s.top && moved.bottom >= s.bottom)
			*update = dx > 0 ? (RECT){ s.left, s.top, moved.left, s.bottom } : (RECT){ moved.right, s.top, s.right, s.bottom };
		else if (moved.left <= s.left && moved.right >= s.right)
			*update = dy > 0 ? (RECT){ s.left, s.top, s.right, moved.top } : (RECT){ s.left, moved.bottom, s.right, s.bottom };
	}
	errno = 0;
	return 1;
}

/* CopyImage for IMAGE_BITMAP: a copy at cx x cy (0 keeps the source size); LR_COPYDELETEORG
   deletes the source. */
void *CopyImage(void *image, unsigned type, int cx, int cy, unsigned flags)
{
	unsigned w, h;
	int fmt = FORMAT_32RGB;
	GpImage copy = NULL;
	GpGraphics g;
	if (type != 0 || !image || GdipGetImageWidth(image, &w) != 0 || GdipGetImageHeight(image, &h) != 0)
		FAIL(ERROR_INVALID_PARAMETER, NULL);
	GdipGetImagePixelFormat(image, &fmt);
	if (cx == 0) cx = w;
	if (cy == 0) cy = h;
	if ((unsigned)cx == w && (unsigned)cy == h) {
		if (GdipCloneBitmapAreaI(0, 0, w, h, fmt, image, &copy) != 0)
			FAIL(ERROR_NOT_ENOUGH_MEMORY, NULL);
	} else {
		if (GdipCreateBitmapFromScan0(cx, cy, 0, FORMAT_32RGB, NULL, &copy) != 0 || GdipGetImageGraphicsContext(copy, &g) != 0)
			FAIL(ERROR_NOT_ENOUGH_MEMORY, NULL);
		GdipSetCompositingMode(g, COMPOSITE_COPY);
		GdipSetInterpolationMode(g, INTERP_HQ_BILINEAR);
		GdipDrawImageRectRectI(g, image, 0, 0, cx, cy, 0, 0, w, h, UNIT_PIXEL, NULL, NULL, NULL);
		GdipDeleteGraphics(g);
	}
	if (flags & 0x2000)
		DeleteObject(image);
	errno = 0;
	return copy;
}

/* ------------------------------------------------------------------ user32: window manager */

/* Calls the window's procedure, as Windows does; under Mono that is
   System.Windows.Forms.XplatUI.SendMessage (hwnd, msg, wParam, lParam), reached through Mono's
   embedding API on the calling thread. */
intptr_t SendMessage(void *hwnd, unsigned msg, intptr_t w, intptr_t l)
{
	static void *method;
	void *(*invoke)(void *, void *, void **, void **) = dlsym(RTLD_DEFAULT, "mono_runtime_invoke");
	void *(*unbox)(void *) = dlsym(RTLD_DEFAULT, "mono_object_unbox");
	void *args[4] = { &hwnd, &msg, &w, &l }, *exc = NULL, *ret;
	if (!method) {
		void *(*image_loaded)(const char *) = dlsym(RTLD_DEFAULT, "mono_image_loaded");
		void *(*class_from_name)(void *, const char *, const char *) = dlsym(RTLD_DEFAULT, "mono_class_from_name");
		void *(*method_from_name)(void *, const char *, int) = dlsym(RTLD_DEFAULT, "mono_class_get_method_from_name");
		void *image = image_loaded ? image_loaded("System.Windows.Forms") : NULL;
		void *klass = image && class_from_name ? class_from_name(image, "System.Windows.Forms", "XplatUI") : NULL;
		method = klass && method_from_name ? method_from_name(klass, "SendMessage", 4) : NULL;
	}
	if (!hwnd || !method || !invoke || !unbox)
		FAIL(ERROR_INVALID_WINDOW_HANDLE, 0);
	ret = invoke(method, NULL, args, &exc);
	errno = 0;
	return ret && !exc ? *(intptr_t *)unbox(ret) : 0;
}
int ShowWindow(void *hwnd, int cmd) { return 0; }
int IsIconic(void *hwnd) { return 0; }
int SetWindowText(void *hwnd, const char *text) { return 1; }
/* The pointer and the windows under it, from the X server WinForms draws on (under Mono's X11
   driver a control's handle is its X window): the deepest window shown at the point. */
static void *display(void)
{
	static void *d;
	if (!d)
		d = XOpenDisplay(NULL);
	return d;
}

void *WindowFromPoint(POINT pt)
{
	void *d = display();
	unsigned long w, child, found = 0;
	int x, y;
	if (!d)
		return NULL;
	for (w = XDefaultRootWindow(d); XTranslateCoordinates(d, XDefaultRootWindow(d), w, pt.x, pt.y, &x, &y, &child) && child; w = child)
		found = child;
	return (void *)found;
}

int GetCursorPos(POINT *pt)
{
	void *d = display();
	unsigned long root, child;
	int x, y;
	unsigned mask;
	if (!pt)
		FAIL(ERROR_INVALID_PARAMETER, 0);
	pt->x = pt->y = 0;
	if (d)
		XQueryPointer(d, XDefaultRootWindow(d), &root, &child, &pt->x, &pt->y, &x, &y, &mask);
	return 1;
}

/* A stable id per string in the range 0xC000..0xFFFF (FNV-1a hash of its bytes). */
unsigned RegisterWindowMessage(const char *s)
{
	uint32_t h = 2166136261u;
	if (!s || !*s)
		FAIL(ERROR_INVALID_PARAMETER, 0);
	for (; *s; s++)
		h = (h ^ (unsigned char)*s) * 16777619u;
	errno = 0;
	return 0xC000 + h % 0x4000;
}

/* ------------------------------------------------------------------ kernel32 */

void SetLastError(int code) { errno = code; }

typedef struct {
	uint16_t wProcessorArchitecture, wReserved;
	uint32_t dwPageSize;
	void *lpMinimumApplicationAddress, *lpMaximumApplicationAddress;
	uintptr_t dwActiveProcessorMask;
	uint32_t dwNumberOfProcessors, dwProcessorType, dwAllocationGranularity;
	uint16_t wProcessorLevel, wProcessorRevision;
} SYSTEM_INFO;

/* Fields as Windows has them: views start at multiples of 64 KB, which are page multiples. */
void GetSystemInfo(SYSTEM_INFO *si)
{
	long n = sysconf(_SC_NPROCESSORS_ONLN);
	memset(si, 0, sizeof *si);
#if defined(__aarch64__)
	si->wProcessorArchitecture = 12;	/* ARM64 */
#elif defined(__arm__)
	si->wProcessorArchitecture = 5;		/* ARM */
#elif defined(__x86_64__)
	si->wProcessorArchitecture = 9;		/* AMD64 */
#endif
	si->dwPageSize = (uint32_t)sysconf(_SC_PAGESIZE);
	si->lpMinimumApplicationAddress = (void *)0x10000;
	si->lpMaximumApplicationAddress = (void *)(uintptr_t)(sizeof(void *) == 8 ? 0x7FFFFFFEFFFFull : 0x7FFEFFFFu);
	si->dwActiveProcessorMask = n >= (long)(8 * sizeof(uintptr_t)) ? ~(uintptr_t)0 : ((uintptr_t)1 << n) - 1;
	si->dwNumberOfProcessors = (uint32_t)n;
	si->dwAllocationGranularity = 0x10000;
}

/* A mapping handle is the file's descriptor (Mono's file handle) tagged with MAPPING, so that
   Mono's SafeFileHandle, which knows no such descriptor, leaves the file open when it closes
   the mapping handle. The mapping lives as long as the file stays open. */
#define MAPPING ((intptr_t)1 << 30)
#define FILE_MAP_WRITE 0x02

typedef struct View { void *p; size_t len; struct View *next; } View;
static View *views;

void *CreateFileMapping(void *file, void *attributes, unsigned protect, unsigned sizeHigh, unsigned sizeLow, void *name)
{
	struct stat st;
	int fd = (int)(intptr_t)file;
	if (fd < 0 || fstat(fd, &st) != 0)
		FAIL(ERROR_INVALID_HANDLE, NULL);
	if (st.st_size == 0 && sizeHigh == 0 && sizeLow == 0)
		FAIL(1006 /* ERROR_FILE_INVALID */, NULL);
	errno = 0;
	return (void *)(MAPPING | fd);
}

void *MapViewOfFile(void *mapping, unsigned access, unsigned offsetHigh, unsigned offsetLow, unsigned bytes)
{
	int fd = (int)((intptr_t)mapping & ~MAPPING);
	off_t offset = (off_t)(((uint64_t)offsetHigh << 32) | offsetLow);
	struct stat st;
	View *v;
	void *p;
	if (!((intptr_t)mapping & MAPPING) || fstat(fd, &st) != 0)
		FAIL(ERROR_INVALID_HANDLE, NULL);
	if (offset % 0x10000)
		FAIL(1132 /* ERROR_MAPPED_ALIGNMENT */, NULL);
	if (bytes == 0)
		bytes = (unsigned)(st.st_size - offset);
	p = mmap(NULL, bytes, (access & FILE_MAP_WRITE) ? PROT_READ | PROT_WRITE : PROT_READ, MAP_SHARED, fd, offset);
	if (p == MAP_FAILED || !(v = malloc(sizeof(View))))
		FAIL(p == MAP_FAILED && errno == EINVAL ? ERROR_INVALID_PARAMETER : ERROR_NOT_ENOUGH_MEMORY, NULL);
	v->p = p;
	v->len = bytes;
	pthread_mutex_lock(&lock);
	v->next = views;
	views = v;
	pthread_mutex_unlock(&lock);
	errno = 0;
	return p;
}

int UnmapViewOfFile(void *p)
{
	View **q, *v = NULL;
	pthread_mutex_lock(&lock);
	for (q = &views; *q; q = &(*q)->next)
		if ((*q)->p == p) {
			v = *q;
			*q = v->next;
			break;
		}
	pthread_mutex_unlock(&lock);
	if (!v)
		FAIL(487 /* ERROR_INVALID_ADDRESS */, 0);
	munmap(v->p, v->len);
	free(v);
	errno = 0;
	return 1;
}
