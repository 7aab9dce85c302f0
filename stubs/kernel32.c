/* STAND-IN for the two kernel32 calls MainForm needs (LoadLibraryA, FreeLibrary), which Mono
 * has no Windows DLL for. Built as libkernel32.so beside EMSAct.exe. LoadLibraryA loads the
 * named shared object with dlopen (backslashes read as slashes) and returns a small handle, 0
 * when it can't be loaded; FreeLibrary unloads it. */
#include <dlfcn.h>
#include <stdlib.h>
#include <string.h>

#define MAX_HANDLES 64
static void *loaded[MAX_HANDLES];

int LoadLibraryA(const char *name) {
    char *path = strdup(name);
    for (char *p = path; *p; p++) if (*p == '\\') *p = '/';
    void *lib = dlopen(path, RTLD_NOW);
    free(path);
    if (!lib) return 0;
    for (int i = 0; i < MAX_HANDLES; i++)
        if (!loaded[i]) { loaded[i] = lib; return i + 1; }
    dlclose(lib);
    return 0;
}

int FreeLibrary(int handle) {
    if (handle < 1 || handle > MAX_HANDLES || !loaded[handle - 1]) return 0;
    dlclose(loaded[handle - 1]);
    loaded[handle - 1] = NULL;
    return 1;
}
