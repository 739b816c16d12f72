/* Stand-in for Windows' kernel32 loader calls (LoadLibraryA, GetProcAddress, FreeLibrary),
   over dlopen, dlsym and dlclose. A bare file name is looked up on LD_LIBRARY_PATH. */
#include <dlfcn.h>

void *LoadLibraryA(const char *fileName)
{
    return dlopen(fileName, RTLD_NOW | RTLD_LOCAL);
}

void *GetProcAddress(void *module, const char *procName)
{
    return dlsym(module, procName);
}

int FreeLibrary(void *module)
{
    return dlclose(module) == 0;
}
