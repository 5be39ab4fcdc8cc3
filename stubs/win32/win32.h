/* Stand-in for the Windows DLLs that the .vb files call: shared by kernel32.c, advapi32.c
 * and winmm.c. Everything Windows keeps lives in files under $WIN32_ROOT ($HOME/.win32). */
#include <errno.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

static void win32_path(char *out, size_t size, const char *rest)
{
    const char *root = getenv("WIN32_ROOT");
    if (root && *root)
        snprintf(out, size, "%s/%s", root, rest);
    else
        snprintf(out, size, "%s/.win32/%s", getenv("HOME") ? getenv("HOME") : ".", rest);
}

/* mkdir -p; 0 on success */
static int win32_mkdirs(const char *path)
{
    char buf[4096];
    snprintf(buf, sizeof buf, "%s", path);
    for (char *p = buf + 1; *p; p++)
        if (*p == '/') {
            *p = 0;
            if (mkdir(buf, 0755) && errno != EEXIST) return -1;
            *p = '/';
        }
    return mkdir(buf, 0755) && errno != EEXIST ? -1 : 0;
}
