/* Stand-in for Windows' kernel32.dll under Mono: only GetModuleHandle, the one call the viewer makes. */
#include <dlfcn.h>
#include <stddef.h>

/* The handle of a module that is already loaded, else NULL (nothing is loaded by asking). */
void *GetModuleHandle(const char *name)
{
    return dlopen(name, RTLD_LAZY | RTLD_NOLOAD);
}
