/*
 * Stand-in for the Windows registry calls of advapi32.dll that modConfig declares
 * (RegOpenKeyExA, RegQueryValueExA, RegCloseKey), for running METracker under Mono off Windows.
 * Built into libadvapi32.so, which Mono loads for "advapi32.dll".
 *
 * The registry is read from a text file in .reg form, named by the environment variable
 * METRACKER_REGISTRY: [HKEY_LOCAL_MACHINE\...] key lines, "Name"="text" values (with \\ and \"
 * escapes) and "Name"=dword:0000000a values. Other lines are passed over. Key and value names
 * match without regard to case. Only HKEY_LOCAL_MACHINE is served.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define HKEY_LOCAL_MACHINE ((int)0x80000002)
#define ERROR_SUCCESS 0
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_MORE_DATA 234
#define REG_SZ 1
#define REG_DWORD 4
#define MAX_KEYS 64

static char *open_keys[MAX_KEYS];

/* Reads the value's text after the opening quote into out, undoing the escapes. */
static void unquote(const char *in, char *out)
{
    while (*in && *in != '"') {
        if (*in == '\\' && in[1])
            in++;
        *out++ = *in++;
    }
    *out = '\0';
}

/*
 * Looks the key up in the file. With value NULL it tells only whether the key is there;
 * otherwise it fills type and data (the string, or the DWORD as 4 bytes) and its size.
 */
static int find(const char *key, const char *value, int *type, char *data, int *size)
{
    const char *path = getenv("METRACKER_REGISTRY");
    FILE *file = path ? fopen(path, "r") : NULL;
    char line[4096], name[4096];
    int in_key = 0, found = 0;

    if (!file)
        return 0;
    while (!found && fgets(line, sizeof line, file)) {
        line[strcspn(line, "\r\n")] = '\0';
        if (line[0] == '[') {
            line[strcspn(line, "]")] = '\0';
            in_key = strcasecmp(line + 1, key) == 0;
            found = in_key && value == NULL;
        } else if (in_key && value && line[0] == '"') {
            char *rest;
            unquote(line + 1, name);
            rest = strstr(line + 1 + strlen(name), "\"=");
            if (!rest || strcasecmp(name, value) != 0)
                continue;
            rest += 2;
            if (strncasecmp(rest, "dword:", 6) == 0) {
                unsigned int dword = (unsigned int)strtoul(rest + 6, NULL, 16);
                *type = REG_DWORD;
                *size = 4;
                memcpy(data, &dword, 4);
            } else if (rest[0] == '"') {
                unquote(rest + 1, data);
                *type = REG_SZ;
                *size = (int)strlen(data) + 1;
            } else {
                continue;
            }
            found = 1;
        }
    }
    fclose(file);
    return found;
}

int RegOpenKeyExA(int hKey, const char *lpSubKey, int ulOptions, int samDesired, int *phkResult)
{
    char key[4096];
    int i;

    if (hKey != HKEY_LOCAL_MACHINE || lpSubKey == NULL)
        return ERROR_INVALID_HANDLE;
    snprintf(key, sizeof key, "HKEY_LOCAL_MACHINE\\%s", lpSubKey);
    if (!find(key, NULL, NULL, NULL, NULL))
        return ERROR_FILE_NOT_FOUND;
    for (i = 0; i < MAX_KEYS; i++) {
        if (open_keys[i] == NULL) {
            open_keys[i] = strdup(key);
            *phkResult = i + 1;
            return ERROR_SUCCESS;
        }
    }
    return ERROR_INVALID_HANDLE;
}

int RegQueryValueExA(int hKey, const char *lpValueName, int *lpReserved, int *lpType,
                     unsigned char *lpData, int *lpcbData)
{
    char data[4096];
    int type, size;

    if (hKey < 1 || hKey > MAX_KEYS || open_keys[hKey - 1] == NULL)
        return ERROR_INVALID_HANDLE;
    if (!find(open_keys[hKey - 1], lpValueName ? lpValueName : "", &type, data, &size))
        return ERROR_FILE_NOT_FOUND;
    if (lpType)
        *lpType = type;
    if (lpData == NULL) {
        if (lpcbData)
            *lpcbData = size;
        return ERROR_SUCCESS;
    }
    if (lpcbData == NULL || *lpcbData < size) {
        if (lpcbData)
            *lpcbData = size;
        return ERROR_MORE_DATA;
    }
    memcpy(lpData, data, size);
    *lpcbData = size;
    return ERROR_SUCCESS;
}

int RegCloseKey(int hKey)
{
    if (hKey < 1 || hKey > MAX_KEYS || open_keys[hKey - 1] == NULL)
        return ERROR_INVALID_HANDLE;
    free(open_keys[hKey - 1]);
    open_keys[hKey - 1] = NULL;
    return ERROR_SUCCESS;
}
