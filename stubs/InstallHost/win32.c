/* Stand-in for the Windows DLLs that the installer's custom actions call: Advapi32/advapi32,
   kernel32, user32 and msi. Only the functions the jobs call are here.

   Registry: keys are folders and values files under $STUB_REGISTRY_ROOT, the 32-bit and the
   64-bit view kept apart (ROOT/32/HKLM/software/..., ROOT/64/HKLM/...). Key names are case-blind
   as on Windows, so folders are lower case. A DWORD value is a file holding "dword:" and eight
   hex digits, as in a .reg file.
   MSI: the installed products are the lines of the file $STUB_MSI_PRODUCTS,
   "{code}<tab>Publisher<tab>InstalledProductName<tab>LocalPackage"; none when it is unset. */
#include <dirent.h>
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define ERROR_SUCCESS 0
#define ERROR_FILE_NOT_FOUND 2
#define ERROR_ACCESS_DENIED 5
#define ERROR_INVALID_HANDLE 6
#define ERROR_INVALID_PARAMETER 87
#define ERROR_MORE_DATA 234
#define ERROR_NO_MORE_ITEMS 259
#define ERROR_UNKNOWN_PRODUCT 1605
#define ERROR_UNKNOWN_PROPERTY 1608

#define KEY_WOW64_32KEY 0x0200
#define REG_DWORD 4
#define REG_CREATED_NEW_KEY 1
#define REG_OPENED_EXISTING_KEY 2
#define MAX_KEYS 64

/* ===== Registry (advapi32) ===== */

static char *open_keys[MAX_KEYS];   /* folder of each open key; handle = index + 1 */

/* Appends key path to folder at n, backslashes as slashes and in lower case; gives the new end. */
static int append_key(char *folder, int n, const char *key)
{
    for (const char *c = key; *c; c++)
        folder[n++] = *c == '\\' ? '/' : (*c >= 'A' && *c <= 'Z' ? *c - 'A' + 'a' : *c);
    folder[n] = '\0';
    return n;
}

static int errno_to_error(void)
{
    return errno == ENOENT || errno == ENOTDIR ? ERROR_FILE_NOT_FOUND : ERROR_ACCESS_DENIED;
}

/* Folder of hive\subkey in the view that samDesired names; NULL if the hive is not known. */
static char *key_folder(uintptr_t hive, const char *subkey, int samDesired)
{
    const char *root = getenv("STUB_REGISTRY_ROOT");
    const char *hivename = hive == 0x80000000u ? "HKCR" : hive == 0x80000001u ? "HKCU" : hive == 0x80000002u ? "HKLM" : NULL;
    if (root == NULL || hivename == NULL)
        return NULL;
    if (subkey == NULL)
        subkey = "";
    char *folder = malloc(strlen(root) + strlen(subkey) + 16);
    int n = sprintf(folder, "%s/%s/%s/", root, samDesired & KEY_WOW64_32KEY ? "32" : "64", hivename);
    append_key(folder, n, subkey);
    return folder;
}

static char *handle_folder(uint32_t hKey)
{
    return hKey >= 1 && hKey <= MAX_KEYS ? open_keys[hKey - 1] : NULL;
}

static int is_folder(const char *path)
{
    struct stat st;
    return stat(path, &st) == 0 && S_ISDIR(st.st_mode);
}

/* Takes over folder; gives 0 when no handle is free. */
static uint32_t new_handle(char *folder)
{
    for (int i = 0; i < MAX_KEYS; i++)
        if (open_keys[i] == NULL) {
            open_keys[i] = folder;
            return i + 1;
        }
    free(folder);
    return 0;
}

int RegOpenKeyEx(uintptr_t hKey, const char *lpSubKey, uint32_t ulOptions, int samDesired, uint32_t *phkResult)
{
    char *folder = key_folder(hKey, lpSubKey, samDesired);
    *phkResult = 0;
    if (folder == NULL)
        return ERROR_INVALID_HANDLE;
    if (!is_folder(folder)) {
        free(folder);
        return ERROR_FILE_NOT_FOUND;
    }
    *phkResult = new_handle(folder);
    return *phkResult ? ERROR_SUCCESS : ERROR_ACCESS_DENIED;
}

int RegCreateKeyEx(uintptr_t hKey, const char *lpSubKey, int reserved, const char *lpClass, uint32_t ulOptions,
                   int samDesired, void *lpSecurityAttributes, uint32_t *phkResult, uint32_t *lpdwDisposition)
{
    char *folder = key_folder(hKey, lpSubKey, samDesired);
    *phkResult = 0;
    if (folder == NULL)
        return ERROR_INVALID_HANDLE;
    *lpdwDisposition = is_folder(folder) ? REG_OPENED_EXISTING_KEY : REG_CREATED_NEW_KEY;
    /* Make each missing folder along the path, as Windows makes each missing key. */
    for (char *slash = strchr(folder + 1, '/'); ; slash = strchr(slash + 1, '/')) {
        if (slash != NULL)
            *slash = '\0';
        if (mkdir(folder, 0755) != 0 && errno != EEXIST) {
            int error = errno_to_error();
            free(folder);
            return error;
        }
        if (slash == NULL)
            break;
        *slash = '/';
    }
    *phkResult = new_handle(folder);
    return *phkResult ? ERROR_SUCCESS : ERROR_ACCESS_DENIED;
}

int RegSetValueEx(uint32_t hKey, const char *lpValueName, uint32_t reserved, uint32_t ulType, const void *lpData, int cbData)
{
    char *folder = handle_folder(hKey);
    if (folder == NULL)
        return ERROR_INVALID_HANDLE;
    if (ulType != REG_DWORD || cbData != 4)
        return ERROR_INVALID_PARAMETER;
    char path[strlen(folder) + strlen(lpValueName ? lpValueName : "") + 2];
    sprintf(path, "%s/%s", folder, lpValueName ? lpValueName : "");
    FILE *f = fopen(path, "w");
    if (f == NULL)
        return errno_to_error();
    uint32_t value;
    memcpy(&value, lpData, 4);
    fprintf(f, "dword:%08x\n", value);
    return fclose(f) == 0 ? ERROR_SUCCESS : ERROR_ACCESS_DENIED;
}

/* Names of the sub-keys of folder, sorted so that an index names the same key each time. */
static int sub_keys(const char *folder, char ***names)
{
    DIR *dir = opendir(folder);
    int count = 0;
    *names = NULL;
    if (dir == NULL)
        return -1;
    for (struct dirent *entry; (entry = readdir(dir)) != NULL; ) {
        if (strcmp(entry->d_name, ".") == 0 || strcmp(entry->d_name, "..") == 0)
            continue;
        char path[strlen(folder) + strlen(entry->d_name) + 2];
        sprintf(path, "%s/%s", folder, entry->d_name);
        if (!is_folder(path))
            continue;
        *names = realloc(*names, (count + 1) * sizeof(char *));
        (*names)[count++] = strdup(entry->d_name);
    }
    closedir(dir);
    qsort(*names, count, sizeof(char *), (int (*)(const void *, const void *))strcmp);
    return count;
}

static void free_names(char **names, int count)
{
    for (int i = 0; i < count; i++)
        free(names[i]);
    free(names);
}

/* The view is the one of hKey, which was opened in the view samDesired names. A key that still
   has sub-keys is refused, as Windows does. */
int RegDeleteKeyEx(uint32_t hKey, const char *lpSubKey, int samDesired, uint32_t reserved)
{
    char *parent = handle_folder(hKey);
    if (parent == NULL)
        return ERROR_INVALID_HANDLE;
    char folder[strlen(parent) + strlen(lpSubKey) + 2];
    append_key(folder, sprintf(folder, "%s/", parent), lpSubKey);

    char **names;
    int count = sub_keys(folder, &names);
    if (count < 0)
        return errno_to_error();
    free_names(names, count);
    if (count > 0)
        return ERROR_ACCESS_DENIED;

    DIR *dir = opendir(folder);
    for (struct dirent *entry; dir != NULL && (entry = readdir(dir)) != NULL; ) {
        char path[sizeof folder + strlen(entry->d_name) + 1];
        sprintf(path, "%s/%s", folder, entry->d_name);
        if (!is_folder(path))
            unlink(path);
    }
    if (dir != NULL)
        closedir(dir);
    return rmdir(folder) == 0 ? ERROR_SUCCESS : errno_to_error();
}

int RegEnumKeyEx(uint32_t hKey, uint32_t index, char *lpName, uint32_t *lpcchName, void *reserved,
                 char *lpClass, uint32_t *lpcchClass, int64_t *lpftLastWriteTime)
{
    char *folder = handle_folder(hKey);
    if (folder == NULL)
        return ERROR_INVALID_HANDLE;
    char **names;
    int count = sub_keys(folder, &names);
    if (count < 0)
        return errno_to_error();
    int result = ERROR_NO_MORE_ITEMS;
    if (index < (uint32_t)count) {
        size_t length = strlen(names[index]);
        if (length + 1 > *lpcchName)
            result = ERROR_MORE_DATA;
        else {
            strcpy(lpName, names[index]);
            *lpcchName = length;
            *lpftLastWriteTime = 0;
            result = ERROR_SUCCESS;
        }
    }
    free_names(names, count);
    return result;
}

uint32_t RegCloseKey(uint32_t hKey)
{
    char *folder = handle_folder(hKey);
    if (folder == NULL)
        return ERROR_INVALID_HANDLE;
    free(folder);
    open_keys[hKey - 1] = NULL;
    return ERROR_SUCCESS;
}

/* ===== kernel32 ===== */

#define FORMAT_MESSAGE_ALLOCATE_BUFFER 0x00000100

/* System text for the codes this stand-in gives; 0 for any other code. */
uint32_t FormatMessage(uint32_t dwFlags, void *lpSource, uint32_t dwMessageId, uint32_t dwLanguageId,
                       char **lpBuffer, uint32_t nSize, void *pArguments)
{
    const char *text;
    switch (dwMessageId) {
    case ERROR_SUCCESS: text = "The operation completed successfully.\r\n"; break;
    case ERROR_FILE_NOT_FOUND: text = "The system cannot find the file specified.\r\n"; break;
    case ERROR_ACCESS_DENIED: text = "Access is denied.\r\n"; break;
    case ERROR_INVALID_HANDLE: text = "The handle is invalid.\r\n"; break;
    case ERROR_INVALID_PARAMETER: text = "The parameter is incorrect.\r\n"; break;
    case ERROR_MORE_DATA: text = "More data is available.\r\n"; break;
    case ERROR_NO_MORE_ITEMS: text = "No more data is available.\r\n"; break;
    default: return 0;
    }
    if (!(dwFlags & FORMAT_MESSAGE_ALLOCATE_BUFFER))
        return 0;
    *lpBuffer = strdup(text);
    return strlen(text);
}

void *LocalFree(void *hMem)
{
    free(hMem);
    return NULL;
}

/* ===== user32 ===== */

/* No window listens here, so the broadcast reaches nobody and succeeds. */
uintptr_t SendMessageTimeout(uint32_t hWnd, int Msg, intptr_t wParam, const char *lParam, int fuFlags,
                             uint32_t uTimeout, intptr_t *lpdwResult)
{
    *lpdwResult = 0;
    return 1;
}

/* ===== msi ===== */

/* Field (0 code, 1 Publisher, 2 InstalledProductName, 3 LocalPackage) of line number index of
   the products file, copied into value; 0 when there is no such line. */
static int product_field(int index, const char *code, int field, char *value, size_t size)
{
    const char *file = getenv("STUB_MSI_PRODUCTS");
    FILE *f = file ? fopen(file, "r") : NULL;
    char line[4096];
    int found = 0;
    for (int i = 0; f != NULL && !found && fgets(line, sizeof line, f) != NULL; ) {
        line[strcspn(line, "\r\n")] = '\0';
        if (line[0] == '\0')
            continue;
        char *fields[4] = { line, "", "", "" };
        for (int k = 1; k < 4; k++) {
            char *tab = strchr(fields[k - 1], '\t');
            if (tab == NULL)
                break;
            *tab = '\0';
            fields[k] = tab + 1;
        }
        if (code != NULL ? strcmp(fields[0], code) == 0 : i == index) {
            snprintf(value, size, "%s", fields[field]);
            found = 1;
        }
        i++;
    }
    if (f != NULL)
        fclose(f);
    return found;
}

int MsiEnumProducts(int iProductIndex, char *lpProductBuf)
{
    return product_field(iProductIndex, NULL, 0, lpProductBuf, 39) ? ERROR_SUCCESS : ERROR_NO_MORE_ITEMS;
}

int MsiGetProductInfo(const char *szProduct, const char *szProperty, char *lpValueBuf, uint32_t *pcchValueBuf)
{
    int field = strcmp(szProperty, "Publisher") == 0 ? 1 : strcmp(szProperty, "InstalledProductName") == 0 ? 2
              : strcmp(szProperty, "LocalPackage") == 0 ? 3 : 0;
    char value[4096];
    if (field == 0)
        return ERROR_UNKNOWN_PROPERTY;
    if (!product_field(0, szProduct, field, value, sizeof value))
        return ERROR_UNKNOWN_PRODUCT;
    size_t length = strlen(value);
    if (lpValueBuf == NULL || length + 1 > *pcchValueBuf) {
        *pcchValueBuf = length;
        return ERROR_MORE_DATA;
    }
    strcpy(lpValueBuf, value);
    *pcchValueBuf = length;
    return ERROR_SUCCESS;
}
