/* Stand-in for kernel32.dll: folders, Windows version and drive types, read from
 * $WIN32_ROOT, WIN32_VERSION and WIN32_DRIVES (see README.md). */
#include "win32.h"

/* Copies text into an API buffer of size bytes; the length copied, or the size needed */
static int win32_copy(char *buf, int size, const char *text)
{
    int len = (int)strlen(text);
    if (len + 1 > size) return len + 1;
    memcpy(buf, text, len + 1);
    return len;
}

int GetWindowsDirectoryA(char *buf, int size)
{
    char path[4096];
    win32_path(path, sizeof path, "Windows");
    return win32_copy(buf, size, path);
}

int GetSystemDirectoryA(char *buf, int size)
{
    char path[4096];
    win32_path(path, sizeof path, "Windows/System32");
    return win32_copy(buf, size, path);
}

int GetTempPathA(int size, char *buf)
{
    char path[4096];
    win32_path(path, sizeof path, "Temp/");
    win32_mkdirs(path);
    return win32_copy(buf, size, path);
}

struct OSVersionInfoEX {
    int Size, Major, Minor, Build, Platform;
    char Info[128];
    short ServicePackMajor, ServicePackMinor, SuiteMask;
    unsigned char ProductType, Reserved;
};

int GetVersionExA(struct OSVersionInfoEX *info)
{
    const char *version = getenv("WIN32_VERSION");
    int major = 5, minor = 1, build = 2600, sp = 2;
    if (version && *version)
        sscanf(version, "%d.%d.%d.%d", &major, &minor, &build, &sp);
    info->Major = major;
    info->Minor = minor;
    info->Build = build;
    info->Platform = 2;
    memset(info->Info, 0, sizeof info->Info);
    if (sp > 0) snprintf(info->Info, sizeof info->Info, "Service Pack %d", sp);
    if (info->Size == 156) {
        info->ServicePackMajor = sp;
        info->ServicePackMinor = 0;
        info->SuiteMask = 0;
        info->ProductType = 1; /* workstation */
        info->Reserved = 0;
    }
    return 1;
}

int GetDriveTypeA(const char *root)
{
    const char *drives = getenv("WIN32_DRIVES");
    if (!drives || !*drives) drives = "C:3";
    for (const char *p = drives; root && *p; p++)
        if ((p == drives || p[-1] == ',') && (*p | 32) == (root[0] | 32) && p[1] == ':')
            return atoi(p + 2);
    return 1; /* no such root */
}
