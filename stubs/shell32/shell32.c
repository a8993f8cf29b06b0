/* Stand-in for the Windows library shell32.dll, which cannot be had here. Mono's DllImport of
   "shell32.dll" finds it as libshell32.so beside the program. It holds only SHGetSpecialFolderPathA,
   for the three folders that PCDInfo asks for, answered with this machine's folders; the
   environment variables LOCALAPPDATA, ProgramData and PUBLIC (its Documents) set them instead. */
#include <stdio.h>
#include <stdlib.h>

#define MAX_PATH 260

/* Writes "<first set of value, fallback><suffix>" into the caller's MAX_PATH buffer. */
static int answer(char *path, const char *value, const char *fallback, const char *suffix)
{
    return snprintf(path, MAX_PATH, "%s%s", value ? value : fallback, suffix) < MAX_PATH;
}

int SHGetSpecialFolderPathA(void *owner, char *path, int folder, int create)
{
    const char *home = getenv("HOME") ? getenv("HOME") : "";
    char fallback[MAX_PATH];
    (void)owner;
    (void)create;
    switch (folder) {
    case 0x1C: /* CSIDL_LOCAL_APPDATA */
        snprintf(fallback, MAX_PATH, "%s/.local/share", home);
        return answer(path, getenv("LOCALAPPDATA"), fallback, "");
    case 0x23: /* CSIDL_COMMON_APPDATA */
        return answer(path, getenv("ProgramData"), "/usr/share", "");
    case 0x2E: /* CSIDL_COMMON_DOCUMENTS */
        snprintf(fallback, MAX_PATH, "%s/Public", home);
        return answer(path, getenv("PUBLIC"), fallback, "/Documents");
    }
    return 0;
}
