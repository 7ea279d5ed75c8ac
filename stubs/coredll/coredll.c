/* Stand-in for coredll.dll, the system library of the Windows CE device that SipSelector was
   made for; it is not part of the program. It holds only the calls the program makes. The
   registry calls read Mono's own registry store (the folder in MONO_REGISTRY_PATH, else
   /etc/mono/registry), so they and Microsoft.Win32.Registry see one registry. The input panel
   calls keep the panel's state and print each call on stderr. */
#include <ctype.h>
#include <dirent.h>
#include <iconv.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_MORE_DATA 234
#define ERROR_NO_MORE_ITEMS 259
#define REG_SZ 1
#define MAX_KEYS 64

static const char *roots[] = { "ClassesRoot", NULL, "LocalMachine", "Users" };
static char *keys[MAX_KEYS]; /* the folder of each open key; its handle is its index + 1 */
static unsigned char current_im[16];
static int panel_shown;

static const char *key_dir(unsigned int hKey)
{
    static char root[4096];
    const char *store = getenv("MONO_REGISTRY_PATH");
    if (hKey - 0x80000000u < 4 && roots[hKey - 0x80000000u]) {
        snprintf(root, sizeof root, "%s/%s", store ? store : "/etc/mono/registry", roots[hKey - 0x80000000u]);
        return root;
    }
    return hKey >= 1 && hKey <= MAX_KEYS ? keys[hKey - 1] : NULL;
}

int RegOpenKeyExW(unsigned int hKey, const char *lpSubKey, int ulOptions, int samDesired, unsigned int *phkResult)
{
    const char *dir = key_dir(hKey);
    struct stat st;
    char *path;
    size_t i;
    int slot = 0;
    if (!dir)
        return ERROR_FILE_NOT_FOUND;
    path = malloc(strlen(dir) + strlen(lpSubKey) + 2);
    sprintf(path, "%s/%s", dir, lpSubKey);
    /* Mono keeps each key's folder in lower case. */
    for (i = strlen(dir); path[i]; i++)
        path[i] = path[i] == '\\' ? '/' : tolower((unsigned char) path[i]);
    while (slot < MAX_KEYS && keys[slot])
        slot++;
    if (slot == MAX_KEYS || stat(path, &st) != 0 || !S_ISDIR(st.st_mode)) {
        free(path);
        return ERROR_FILE_NOT_FOUND;
    }
    keys[slot] = path;
    *phkResult = slot + 1;
    return 0;
}

int RegCloseKey(unsigned int hKey)
{
    if (hKey >= 1 && hKey <= MAX_KEYS) {
        free(keys[hKey - 1]);
        keys[hKey - 1] = NULL;
    }
    return 0;
}

static int is_key(const struct dirent *entry)
{
    return entry->d_type == DT_DIR && entry->d_name[0] != '.';
}

/* Name arrives as a copy of the caller's space-padded string, and only what stands before its
   first NUL is copied back, so the key name is written over the padding with no NUL after it. */
int RegEnumKeyEx(unsigned int hKey, unsigned int dwIndex, char *Name, unsigned int *cbName, void *dwReserved,
                 char *Class, unsigned int *cbClass, void *LWT)
{
    const char *dir = key_dir(hKey);
    struct dirent **list;
    int count = dir ? scandir(dir, &list, is_key, alphasort) : -1, result = ERROR_NO_MORE_ITEMS, i;
    if (count < 0)
        return ERROR_FILE_NOT_FOUND;
    if (dwIndex < (unsigned int) count) {
        size_t length = strlen(list[dwIndex]->d_name);
        result = ERROR_MORE_DATA;
        if (length < *cbName && length <= strlen(Name)) {
            memcpy(Name, list[dwIndex]->d_name, length);
            *cbName = length;
            result = 0;
        }
    }
    for (i = 0; i < count; i++)
        free(list[i]);
    free(list);
    return result;
}

/* Gives a string value from the key's values.xml as UTF-16LE with its terminating null. */
int RegQueryValueExW(unsigned int hKey, const char *lpValueName, unsigned int lpReserved, unsigned int *lpType,
                     unsigned char *lpData, unsigned int *lpcbData)
{
    static const struct { const char *entity; char character; } entities[] = {
        { "&amp;", '&' }, { "&lt;", '<' }, { "&gt;", '>' }, { "&quot;", '"' }, { "&apos;", '\'' } };
    const char *dir = key_dir(hKey);
    char path[4096], pattern[4096], *xml, *text, *end, *read, *write, *in, *out, *utf16;
    size_t in_left, out_left, needed;
    long size;
    int result = ERROR_FILE_NOT_FOUND, i;
    iconv_t converter;
    FILE *file;
    if (!dir)
        return ERROR_FILE_NOT_FOUND;
    snprintf(path, sizeof path, "%s/values.xml", dir);
    if (!(file = fopen(path, "rb")))
        return ERROR_FILE_NOT_FOUND;
    fseek(file, 0, SEEK_END);
    size = ftell(file);
    rewind(file);
    xml = calloc(size + 1, 1);
    fread(xml, 1, size, file);
    fclose(file);
    snprintf(pattern, sizeof pattern, "name=\"%s\"", lpValueName);
    if ((text = strstr(xml, pattern)) && (text = strchr(text, '>')) && (end = strchr(++text, '<'))) {
        *end = 0;
        for (read = write = text; *read; write++) {
            for (i = 0; i < 5 && strncmp(read, entities[i].entity, strlen(entities[i].entity)); i++)
                ;
            *write = i < 5 ? entities[i].character : *read;
            read += i < 5 ? strlen(entities[i].entity) : 1;
        }
        *write = 0;
        in = text;
        in_left = strlen(text);
        out_left = 2 * in_left;
        out = utf16 = calloc(out_left + 2, 1);
        converter = iconv_open("UTF-16LE", "UTF-8");
        iconv(converter, &in, &in_left, &out, &out_left);
        iconv_close(converter);
        needed = out - utf16 + 2;
        result = ERROR_MORE_DATA;
        if (needed <= *lpcbData) {
            memcpy(lpData, utf16, needed);
            result = 0;
        }
        *lpcbData = needed;
        *lpType = REG_SZ;
        free(utf16);
    }
    free(xml);
    return result;
}

int SipShowIM(int flags)
{
    panel_shown = flags;
    fprintf(stderr, "SipShowIM %d\n", flags);
    return 1;
}

int SipSetCurrentIM(const unsigned char *clsid)
{
    const unsigned char *c = memcpy(current_im, clsid, 16);
    fprintf(stderr, "SipSetCurrentIM {%02x%02x%02x%02x-%02x%02x-%02x%02x-%02x%02x-%02x%02x%02x%02x%02x%02x}\n",
            c[3], c[2], c[1], c[0], c[5], c[4], c[7], c[6], c[8], c[9], c[10], c[11], c[12], c[13], c[14], c[15]);
    return 1;
}

/* The device's calls for reading back the panel's state and the current input method. info
   points to a SIPINFO, whose second member holds the flags; SIPF_ON is the 1 that SipShowIM took. */
int SipGetInfo(unsigned int *info)
{
    info[1] = panel_shown;
    return 1;
}

int SipGetCurrentIM(unsigned char *clsid)
{
    memcpy(clsid, current_im, 16);
    return 1;
}
