/* Stand-in for the three kernel32 calls that OzSpi makes, for Mono on Linux, where no Windows DLL
   loads: built as libkernel32.so beside OzSPI.dll, it hands each call on to dlopen, dlsym and
   dlclose. */
#include <dlfcn.h>
#include <stdlib.h>
#include <string.h>

void *LoadLibrary(const char *path)
{
    /* Windows takes '\' as well as '/' between folders; the paths from OzSpi hold '\'. */
    char *unix_path = strdup(path);
    for (char *c = unix_path; *c; c++)
        if (*c == '\\')
            *c = '/';
    void *handle = dlopen(unix_path, RTLD_NOW | RTLD_LOCAL);
    free(unix_path);
    return handle;
}

void *GetProcAddress(void *handle, const char *name)
{
    /* As on Windows, a handle of 0 finds nothing (dlsym would take it for the global scope). */
    return handle ? dlsym(handle, name) : NULL;
}

int FreeLibrary(void *handle)
{
    return handle && dlclose(handle) == 0;
}
