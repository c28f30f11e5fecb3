/* Stand-in for the three kernel32 functions that IFilterLoader declares (LoadLibrary,
 * GetProcAddress, FreeLibrary), over dlopen, dlsym and dlclose. Pelderen.dll.config maps
 * kernel32.dll to this library under Mono. */
#include <dlfcn.h>

void *LoadLibrary(const char *path) { return dlopen(path, RTLD_NOW); }

void *GetProcAddress(void *module, const char *name) { return dlsym(module, name); }

int FreeLibrary(void *module) { return dlclose(module) == 0; }
