/* Stand-in for Windows' shell32.dll SHGetFileInfo (the only call the code makes: 009 IMPORT_EXPORT.cs
 * GetIconOfFile_Folder asks for a small icon handle) and user32.dll's DestroyIcon (which releases it),
 * for Mono on Linux. Built with gcc by
 * 009_TeltanoSelvatroTAP/src/Teltano.Selvatro.TAP.csproj and mapped in by a <dllmap> in
 * Teltano.Selvatro.TAP.dll.config. It hands back a blank 16x16 icon made with libgdiplus, which
 * Mono's Icon.FromHandle accepts once Windows Forms has started GDI+. */
#include <stdint.h>
#include <string.h>

typedef struct { void *hIcon; intptr_t iIcon; uint32_t dwAttributes; char szDisplayName[260]; char szTypeName[80]; } SHFILEINFOA;

extern int GdipCreateBitmapFromScan0(int width, int height, int stride, int format, void *scan0, void **bitmap);
extern int GdipCreateHICONFromBitmap(void *bitmap, void **hicon);
extern int GdipDisposeImage(void *image);

#define SHGFI_ICON 0x100
#define PixelFormat32bppARGB 0x26200A

uintptr_t SHGetFileInfo(const char *path, uint32_t attributes, SHFILEINFOA *info, uint32_t size, uint32_t flags)
{
    void *bitmap = 0, *icon = 0;
    if (!info) return 0;
    memset(info, 0, size < sizeof(SHFILEINFOA) ? size : sizeof(SHFILEINFOA));
    if (!(flags & SHGFI_ICON)) return 1;
    if (GdipCreateBitmapFromScan0(16, 16, 0, PixelFormat32bppARGB, 0, &bitmap) != 0) return 0;
    GdipCreateHICONFromBitmap(bitmap, &icon);
    GdipDisposeImage(bitmap);
    info->hIcon = icon;
    return icon != 0;
}

/* Mono's Icon.FromHandle copies the image, so the icon made above can be freed here. */
int DestroyIcon(void *icon)
{
    return icon && GdipDisposeImage(icon) == 0;
}
