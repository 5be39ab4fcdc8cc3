/* Stand-in for advapi32.dll's registry: a key is a folder
 * $WIN32_ROOT/registry/<HKEY_ROOT_NAME>/<sub\key as folders>, a value a file named after it
 * whose first line is the type number and the rest the raw data. */
#include "win32.h"
#include <dirent.h>
#include <unistd.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_MORE_DATA 234

static const char *roots[] = { "HKEY_CLASSES_ROOT", "HKEY_CURRENT_USER", "HKEY_LOCAL_MACHINE",
    "HKEY_USERS", "HKEY_PERFORMANCE_DATA", "HKEY_CURRENT_CONFIG", "HKEY_DYN_DATA" };
static char *opened[256]; /* folder of each open handle; handle = index */

/* The folder of hKey\sub; 0 when hKey is no known handle */
static int key_path(int hKey, const char *sub, char *out, size_t size)
{
    unsigned int root = (unsigned int)hKey - 0x80000000u;
    char rest[4096];
    if (root < 7) {
        snprintf(rest, sizeof rest, "registry/%s", roots[root]);
        win32_path(out, size, rest);
    } else if (hKey > 0 && hKey < 256 && opened[hKey])
        snprintf(out, size, "%s", opened[hKey]);
    else
        return 0;
    if (sub && *sub) {
        size_t len = strlen(out);
        snprintf(out + len, size - len, "/%s", sub);
        for (char *p = out + len; *p; p++)
            if (*p == '\\') *p = '/';
    }
    return 1;
}

static int open_handle(const char *path, int *phkResult)
{
    for (int h = 1; h < 256; h++)
        if (!opened[h]) {
            opened[h] = strdup(path);
            *phkResult = h;
            return 0;
        }
    return ERROR_ACCESS_DENIED;
}

static int is_dir(const char *path)
{
    struct stat st;
    return stat(path, &st) == 0 && S_ISDIR(st.st_mode);
}

int RegOpenKeyExA(int hKey, const char *lpSubKey, int ulOptions, int samDesired, int *phkResult)
{
    char path[4096];
    if (!key_path(hKey, lpSubKey, path, sizeof path)) return ERROR_INVALID_HANDLE;
    if (!is_dir(path)) return ERROR_FILE_NOT_FOUND;
    return open_handle(path, phkResult);
}

int RegCreateKeyA(int hKey, const char *lpSubKey, int *phkResult)
{
    char path[4096];
    if (!key_path(hKey, lpSubKey, path, sizeof path)) return ERROR_INVALID_HANDLE;
    if (win32_mkdirs(path)) return ERROR_ACCESS_DENIED;
    return open_handle(path, phkResult);
}

/* A key that still has sub-keys is refused, as Windows does */
int RegDeleteKeyA(int hKey, const char *lpSubKey)
{
    char path[4096], file[8192];
    struct dirent *entry;
    DIR *dir;
    if (!key_path(hKey, lpSubKey, path, sizeof path)) return ERROR_INVALID_HANDLE;
    if (!(dir = opendir(path))) return ERROR_FILE_NOT_FOUND;
    while ((entry = readdir(dir)))
        if (entry->d_name[0] != '.') {
            snprintf(file, sizeof file, "%s/%s", path, entry->d_name);
            if (is_dir(file)) {
                closedir(dir);
                return ERROR_ACCESS_DENIED;
            }
        }
    rewinddir(dir);
    while ((entry = readdir(dir)))
        if (entry->d_name[0] != '.') {
            snprintf(file, sizeof file, "%s/%s", path, entry->d_name);
            unlink(file);
        }
    closedir(dir);
    return rmdir(path) ? ERROR_ACCESS_DENIED : 0;
}

int RegCloseKey(int hKey)
{
    if (hKey <= 0 || hKey >= 256 || !opened[hKey]) return ERROR_INVALID_HANDLE;
    free(opened[hKey]);
    opened[hKey] = NULL;
    return 0;
}

/* String data (types 1 and 2) is handed back with a terminating null */
int RegQueryValueExA(int hKey, const char *lpValueName, int *lpReserved, int *lpType,
                     unsigned char *lpData, int *lpcbData)
{
    char path[4096];
    unsigned char data[65536];
    int type = 0, len;
    FILE *f;
    if (!key_path(hKey, lpValueName, path, sizeof path)) return ERROR_INVALID_HANDLE;
    if (!(f = fopen(path, "rb"))) return ERROR_FILE_NOT_FOUND;
    if (fscanf(f, "%d", &type) != 1 || fgetc(f) != '\n') type = 0;
    len = (int)fread(data, 1, sizeof data - 1, f);
    fclose(f);
    if ((type == 1 || type == 2) && (len == 0 || data[len - 1] != 0)) data[len++] = 0;
    if (lpType) *lpType = type;
    if (lpData && lpcbData && *lpcbData < len) {
        *lpcbData = len;
        return ERROR_MORE_DATA;
    }
    if (lpData) memcpy(lpData, data, len);
    if (lpcbData) *lpcbData = len;
    return 0;
}

int RegSetValueExA(int hKey, const char *lpValueName, int Reserved, int dwType,
                   const unsigned char *lpData, int cbData)
{
    char path[4096];
    FILE *f;
    if (!key_path(hKey, lpValueName, path, sizeof path)) return ERROR_INVALID_HANDLE;
    if (!(f = fopen(path, "wb"))) return ERROR_ACCESS_DENIED;
    fprintf(f, "%d\n", dwType);
    if (cbData > 0) fwrite(lpData, 1, cbData, f);
    return fclose(f) ? ERROR_ACCESS_DENIED : 0;
}
