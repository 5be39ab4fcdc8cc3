/* Stand-in for winmm.dll's mciSendStringA: open (of a device named as "D:"), set door open|closed,
 * close of a CD drive alias; the door state of each drive is written to $WIN32_ROOT/cdrom/<letter>. */
#include "win32.h"

#define MCIERR_INVALID_DEVICE_NAME 263

static struct { char name[256]; char letter; } aliases[26];

static int find_alias(const char *name)
{
    for (int i = 0; i < 26; i++)
        if (aliases[i].letter && !strcmp(aliases[i].name, name)) return i;
    return -1;
}

int mciSendStringA(const char *lpstrCommand, char *lpstrReturnString, int uReturnLength, int hwndCallback)
{
    char command[1024], *word[16];
    int words = 0, i;
    snprintf(command, sizeof command, "%s", lpstrCommand ? lpstrCommand : "");
    for (char *w = strtok(command, " "); w && words < 16; w = strtok(NULL, " ")) word[words++] = w;
    if (words >= 2 && !strcmp(word[0], "open")) {
        if (strlen(word[1]) != 2 || word[1][1] != ':') return MCIERR_INVALID_DEVICE_NAME;
        for (i = 2; i + 1 < words && strcmp(word[i], "alias"); i++) ;
        const char *name = i + 1 < words ? word[i + 1] : word[1];
        int slot = find_alias(name);
        for (int j = 0; slot < 0 && j < 26; j++)
            if (!aliases[j].letter) slot = j;
        if (slot < 0) return MCIERR_INVALID_DEVICE_NAME;
        snprintf(aliases[slot].name, sizeof aliases[slot].name, "%s", name);
        aliases[slot].letter = word[1][0];
        return 0;
    }
    if (words < 2 || (i = find_alias(word[1])) < 0) return MCIERR_INVALID_DEVICE_NAME;
    if (!strcmp(word[0], "close")) {
        aliases[i].letter = 0;
        return 0;
    }
    if (!strcmp(word[0], "set") && words == 4 && !strcmp(word[2], "door")) {
        char path[4096], rest[16];
        FILE *f;
        win32_path(path, sizeof path, "cdrom");
        win32_mkdirs(path);
        snprintf(rest, sizeof rest, "cdrom/%c", aliases[i].letter);
        win32_path(path, sizeof path, rest);
        if (!(f = fopen(path, "w"))) return MCIERR_INVALID_DEVICE_NAME;
        fprintf(f, "%s\n", word[3]);
        fclose(f);
        return 0;
    }
    return MCIERR_INVALID_DEVICE_NAME;
}
