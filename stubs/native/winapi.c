/* Stand-in for the Windows DLLs that TALBEREL calls (user32, gdi32, shell32, shlwapi, kernel32),
   with just those functions. The screen is the X display named by DISPLAY (Xvfb here), and the
   application-data folders are the ones Mono gives for ApplicationData and LocalApplicationData. */
#include <X11/Xlib.h>
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define MAX_PATH 260
#define E_FAIL ((int)0x80004005)
#define E_INVALIDARG ((int)0x80070057)

/* user32: the handle of the whole screen is the X display, NULL when there is none. */
void *GetDC(void *hwnd)
{
    return hwnd ? NULL : XOpenDisplay(NULL);
}

int ReleaseDC(void *hwnd, void *hdc)
{
    return hdc ? (XCloseDisplay(hdc), 1) : 0;
}

/* gdi32: DESKTOPHORZRES (118) and DESKTOPVERTRES (117) of the display's default screen. */
int GetDeviceCaps(void *hdc, int index)
{
    Display *display = hdc;
    if (!display)
        return 0;
    if (index == 118)
        return DisplayWidth(display, DefaultScreen(display));
    if (index == 117)
        return DisplayHeight(display, DefaultScreen(display));
    return 0;
}

/* kernel32 */
int CreateDirectoryA(const char *path, void *security)
{
    return mkdir(path, 0777) == 0;
}

/* shell32: CSIDL_APPDATA (0x1A) and CSIDL_LOCAL_APPDATA (0x1C), created with all their parents
   under CSIDL_FLAG_CREATE (0x8000). */
int SHGetFolderPathA(void *hwnd, int csidl, void *token, int flags, char *path)
{
    int roaming = (csidl & 0xFF) == 0x1A;
    const char *xdg = getenv(roaming ? "XDG_CONFIG_HOME" : "XDG_DATA_HOME");
    const char *home = getenv("HOME");
    int n;

    if (!roaming && (csidl & 0xFF) != 0x1C)
        return E_INVALIDARG;
    if (xdg && *xdg)
        n = snprintf(path, MAX_PATH, "%s", xdg);
    else if (home && *home)
        n = snprintf(path, MAX_PATH, "%s/%s", home, roaming ? ".config" : ".local/share");
    else
        return E_FAIL;
    if (n >= MAX_PATH)
        return E_FAIL;
    if (csidl & 0x8000) {
        for (char *p = strchr(path + 1, '/'); p; p = strchr(p + 1, '/')) {
            *p = '\0';
            mkdir(path, 0777);
            *p = '/';
        }
        if (mkdir(path, 0777) != 0 && errno != EEXIST)
            return E_FAIL;
    }
    return 0;
}

/* shlwapi: joins with one '/'; FALSE, and the path unchanged, when the result would not fit. */
int PathAppendA(char *path, const char *more)
{
    size_t n = strlen(path);
    int sep;

    while (*more == '/')
        more++;
    sep = n > 0 && path[n - 1] != '/';
    if (n + sep + strlen(more) >= MAX_PATH)
        return 0;
    if (sep)
        path[n++] = '/';
    strcpy(path + n, more);
    return 1;
}
