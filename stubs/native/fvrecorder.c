/* Stand-in for FVRecorder.dll, the native recording indicator. The indicator is a flag here; when
   it is turned on with a log level above 0, it says so in one line on standard error. */
#include <stdio.h>
#include <string.h>

int SHGetFolderPathA(void *hwnd, int csidl, void *token, int flags, char *path);
int PathAppendA(char *path, const char *more);

static int indicator_on;

int StartFVRecorder(int logLevel, const char *fileName)
{
    if (indicator_on || !fileName || !*fileName)
        return -1;
    indicator_on = 1;
    if (logLevel > 0)
        fprintf(stderr, "FVRecorder: recording indicator on for %s\n", fileName);
    return 0;
}

int StopFVRecorder(void)
{
    if (!indicator_on)
        return -1;
    indicator_on = 0;
    return 0;
}

/* The folder that TALBEREL's GetLocalAppDataDir builds: LocalApplicationData/TALBEREL/FreshVoice. */
int FV_GetLocalAppDataDir(char *path, int pathLen)
{
    char dir[261];

    if (SHGetFolderPathA(NULL, 0x1C, NULL, 0, dir) != 0 || !PathAppendA(dir, "TALBEREL")
        || !PathAppendA(dir, "FreshVoice") || (int)strlen(dir) >= pathLen)
        return -1;
    strcpy(path, dir);
    return 0;
}
