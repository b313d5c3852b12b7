/*
 * Stand-in for Windows CE's coredll.dll, built as libcoredll.so for Mono's DllImport.
 * It is not Windows CE: it keeps the registry in the folder named by COREDLL_REGISTRY
 * (a folder per root and key, a file per value: 4 little-endian type bytes, then the data),
 * keeps the device manager's Drivers\Active entries in that registry, and answers a
 * reboot request with a line on standard output. Only the calls the program makes are here.
 */
#define _XOPEN_SOURCE 700
#include <dirent.h>
#include <ftw.h>
#include <iconv.h>
#include <limits.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define ERROR_SUCCESS 0
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_OUTOFMEMORY 14
#define ERROR_MORE_DATA 234
#define ERROR_NO_MORE_ITEMS 259
#define REG_SZ 1
#define REG_DWORD 4
#define IOCTL_HAL_REBOOT 0x0101003C
#define MAX_HANDLES 256
#define HKLM 0x80000002

static const char *roots[] = { "HKCR", "HKCU", "HKLM", "HKU" };
static char *handles[MAX_HANDLES]; /* handle n is the folder handles[n - 1] */

/* The folder of an open or predefined key, or NULL. */
static const char *key_dir(intptr_t hkey, char *buf)
{
    uint32_t low = (uint32_t)hkey;
    const char *base = getenv("COREDLL_REGISTRY");
    if (low >= 0x80000000u && low <= 0x80000003u) {
        if (!base)
            return NULL;
        snprintf(buf, PATH_MAX, "%s/%s", base, roots[low - 0x80000000u]);
        return buf;
    }
    if (hkey < 1 || hkey > MAX_HANDLES)
        return NULL;
    return handles[hkey - 1];
}

/* The folder of sub (backslash-separated) under an open or predefined key; with create, makes
   the missing folders and tells in *existed whether the key was there. */
static int key_path(intptr_t hkey, const char *sub, char *out, int create, int *existed)
{
    char buf[PATH_MAX];
    const char *dir = key_dir(hkey, buf);
    struct stat st;
    if (!dir)
        return ERROR_INVALID_HANDLE;
    size_t n = snprintf(out, PATH_MAX, "%s", dir);
    if (create) {
        mkdir(getenv("COREDLL_REGISTRY"), 0755);
        mkdir(out, 0755);
        *existed = 1;
    }
    while (sub && *sub) {
        size_t len = strcspn(sub, "\\");
        if (len > 0) {
            n += snprintf(out + n, PATH_MAX - n, "/%.*s", (int)len, sub);
            if (stat(out, &st) != 0 || !S_ISDIR(st.st_mode)) {
                if (!create || mkdir(out, 0755) != 0)
                    return ERROR_FILE_NOT_FOUND;
                *existed = 0;
            }
        }
        sub += len + (sub[len] != '\0');
    }
    if (stat(out, &st) != 0 || !S_ISDIR(st.st_mode))
        return ERROR_FILE_NOT_FOUND;
    return ERROR_SUCCESS;
}

static int open_handle(const char *path, intptr_t *phk)
{
    for (int i = 0; i < MAX_HANDLES; i++)
        if (!handles[i]) {
            handles[i] = strdup(path);
            *phk = i + 1;
            return ERROR_SUCCESS;
        }
    return ERROR_OUTOFMEMORY;
}

int RegCreateKeyEx(intptr_t hkey, const char *sub, int reserved, char *cls, int options,
                   int sam, void *security, intptr_t *phk, int *disposition)
{
    char path[PATH_MAX];
    int existed, rslt = key_path(hkey, sub, path, 1, &existed);
    if (rslt != ERROR_SUCCESS)
        return rslt;
    *disposition = existed ? 2 : 1;
    return open_handle(path, phk);
}

int RegOpenKeyEx(intptr_t hkey, const char *sub, int options, int sam, intptr_t *phk)
{
    char path[PATH_MAX];
    int rslt = key_path(hkey, sub, path, 0, NULL);
    return rslt != ERROR_SUCCESS ? rslt : open_handle(path, phk);
}

int RegCloseKey(intptr_t hkey)
{
    if (hkey < 1 || hkey > MAX_HANDLES || !handles[hkey - 1])
        return ERROR_INVALID_HANDLE;
    free(handles[hkey - 1]);
    handles[hkey - 1] = NULL;
    return ERROR_SUCCESS;
}

static int write_value(const char *dir, const char *name, uint32_t type, const void *data, int size)
{
    char path[PATH_MAX];
    snprintf(path, sizeof path, "%s/%s", dir, name);
    FILE *f = fopen(path, "wb");
    if (!f)
        return ERROR_FILE_NOT_FOUND;
    unsigned char head[4] = { type, type >> 8, type >> 16, type >> 24 };
    fwrite(head, 1, 4, f);
    fwrite(data, 1, size, f);
    fclose(f);
    return ERROR_SUCCESS;
}

int RegSetValueEx(intptr_t hkey, const char *name, int reserved, int type,
                  const unsigned char *data, int size)
{
    char dir[PATH_MAX];
    int rslt = key_path(hkey, NULL, dir, 0, NULL);
    return rslt != ERROR_SUCCESS ? rslt : write_value(dir, name, type, data, size);
}

/* Reads a value into data (NULL: size only), as RegQueryValueEx does. */
static int read_value(const char *dir, const char *name, int *type, unsigned char *data, int *size)
{
    char path[PATH_MAX];
    unsigned char head[4];
    struct stat st;
    snprintf(path, sizeof path, "%s/%s", dir, name);
    if (stat(path, &st) != 0 || !S_ISREG(st.st_mode) || st.st_size < 4)
        return ERROR_FILE_NOT_FOUND;
    FILE *f = fopen(path, "rb");
    if (!f)
        return ERROR_FILE_NOT_FOUND;
    int need = (int)st.st_size - 4, rslt = ERROR_SUCCESS;
    fread(head, 1, 4, f);
    if (type)
        *type = head[0] | head[1] << 8 | head[2] << 16 | (uint32_t)head[3] << 24;
    if (data && *size < need)
        rslt = ERROR_MORE_DATA;
    else if (data)
        fread(data, 1, need, f);
    *size = need;
    fclose(f);
    return rslt;
}

int RegQueryValueEx(intptr_t hkey, const char *name, void *reserved, int *type,
                    unsigned char *data, int *size)
{
    char dir[PATH_MAX];
    int rslt = key_path(hkey, NULL, dir, 0, NULL);
    return rslt != ERROR_SUCCESS ? rslt : read_value(dir, name, type, data, size);
}

int RegDeleteValue(intptr_t hkey, const char *name)
{
    char dir[PATH_MAX], path[PATH_MAX];
    struct stat st;
    int rslt = key_path(hkey, NULL, dir, 0, NULL);
    if (rslt != ERROR_SUCCESS)
        return rslt;
    snprintf(path, sizeof path, "%s/%s", dir, name);
    if (stat(path, &st) != 0 || !S_ISREG(st.st_mode) || unlink(path) != 0)
        return ERROR_FILE_NOT_FOUND;
    return ERROR_SUCCESS;
}

static int remove_entry(const char *path, const struct stat *st, int flag, struct FTW *ftw)
{
    return remove(path);
}

static int delete_tree(const char *path)
{
    return nftw(path, remove_entry, 16, FTW_DEPTH | FTW_PHYS) == 0 ? ERROR_SUCCESS : ERROR_FILE_NOT_FOUND;
}

int RegDeleteKey(intptr_t hkey, const char *sub)
{
    char path[PATH_MAX];
    int rslt = key_path(hkey, sub, path, 0, NULL);
    return rslt != ERROR_SUCCESS ? rslt : delete_tree(path);
}

int RegFlushKey(intptr_t hkey)
{
    char dir[PATH_MAX];
    return key_path(hkey, NULL, dir, 0, NULL);
}

static int by_name(const void *a, const void *b)
{
    return strcmp(*(char *const *)a, *(char *const *)b);
}

/* The subkey names of dir, sorted; the caller frees them. */
static int subkeys(const char *dir, char ***names)
{
    char path[PATH_MAX];
    struct stat st;
    struct dirent *e;
    int count = 0;
    DIR *d = opendir(dir);
    *names = NULL;
    while (d && (e = readdir(d))) {
        snprintf(path, sizeof path, "%s/%s", dir, e->d_name);
        if (e->d_name[0] == '.' || stat(path, &st) != 0 || !S_ISDIR(st.st_mode))
            continue;
        *names = realloc(*names, (count + 1) * sizeof **names);
        (*names)[count++] = strdup(e->d_name);
    }
    if (d)
        closedir(d);
    qsort(*names, count, sizeof **names, by_name);
    return count;
}

static void free_names(char **names, int count)
{
    while (count > 0)
        free(names[--count]);
    free(names);
}

/* UTF-8 text as UTF-16LE with a terminating null; returns the length in characters, or -1. */
static int to_utf16(const char *text, unsigned char *out, size_t chars)
{
    char *in = (char *)text, *o = (char *)out;
    size_t inleft = strlen(text), outleft = chars * 2;
    iconv_t cd = iconv_open("UTF-16LE", "UTF-8");
    size_t r = iconv(cd, &in, &inleft, &o, &outleft);
    iconv_close(cd);
    if (r == (size_t)-1 || outleft < 2)
        return -1;
    o[0] = o[1] = 0;
    return (int)(chars - outleft / 2);
}

int RegEnumKeyEx(intptr_t hkey, int index, unsigned char *name, int *chars, int reserved,
                 char *cls, int *clsSize, int lastWrite)
{
    char dir[PATH_MAX], **names;
    int rslt = key_path(hkey, NULL, dir, 0, NULL);
    if (rslt != ERROR_SUCCESS)
        return rslt;
    int count = subkeys(dir, &names);
    rslt = ERROR_NO_MORE_ITEMS;
    if (index >= 0 && index < count) {
        int len = to_utf16(names[index], name, *chars);
        rslt = len < 0 ? ERROR_MORE_DATA : ERROR_SUCCESS;
        if (len >= 0)
            *chars = len;
    }
    free_names(names, count);
    return rslt;
}

/* Finds the Drivers\Active folder and the entry there holding hnd; returns the highest Hnd. */
static uint32_t scan_active(char *active, uint32_t hnd, char *found)
{
    char entry[PATH_MAX], **names;
    uint32_t max = 0, value;
    int size, count, existed;
    if (key_path(HKLM, "Drivers\\Active", active, 1, &existed) != ERROR_SUCCESS)
        return 0;
    count = subkeys(active, &names);
    for (int i = 0; i < count; i++) {
        snprintf(entry, sizeof entry, "%s/%s", active, names[i]);
        size = 4;
        if (read_value(entry, "Hnd", NULL, (unsigned char *)&value, &size) != ERROR_SUCCESS)
            continue;
        if (value > max)
            max = value;
        if (value == hnd && found && !*found)
            strcpy(found, entry);
    }
    free_names(names, count);
    return max;
}

intptr_t ActivateDevice(const char *devKey, int clientInfo)
{
    char driver[PATH_MAX], active[PATH_MAX], entry[PATH_MAX];
    unsigned char text[1024];
    int size = sizeof text, index = 1, n, chars;
    if (key_path(HKLM, devKey, driver, 0, NULL) != ERROR_SUCCESS)
        return 0;
    uint32_t hnd = scan_active(active, 0, NULL) + 1;
    for (n = 1;; n++) {
        snprintf(entry, sizeof entry, "%s/%02d", active, n);
        if (mkdir(entry, 0755) == 0)
            break;
    }
    chars = to_utf16(devKey, text, sizeof text / 2);
    write_value(entry, "Key", REG_SZ, text, (chars + 1) * 2);
    write_value(entry, "Hnd", REG_DWORD, &hnd, 4);
    if (read_value(driver, "Prefix", NULL, text, &size) == ERROR_SUCCESS && size >= 2) {
        char suffix[16];
        int extra = 4;
        read_value(driver, "Index", NULL, (unsigned char *)&index, &extra);
        snprintf(suffix, sizeof suffix, "%d:", index);
        chars = size / 2 - 1 + to_utf16(suffix, text + size - 2, sizeof text / 2 - size / 2 + 1);
        write_value(entry, "Name", REG_SZ, text, (chars + 1) * 2);
    }
    return hnd;
}

int DeactivateDevice(intptr_t device)
{
    char active[PATH_MAX], found[PATH_MAX] = "";
    scan_active(active, (uint32_t)device, found);
    return *found && delete_tree(found) == ERROR_SUCCESS;
}

int KernelIoControl(int code, void *in, int inSize, void *out, int outSize, int *returned)
{
    if (code != IOCTL_HAL_REBOOT)
        return 0;
    printf("coredll stand-in: reboot requested (IOCTL_HAL_REBOOT)\n");
    fflush(stdout);
    return 1;
}
