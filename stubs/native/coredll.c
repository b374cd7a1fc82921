/* Stand-in for the handheld's system library coredll.dll (Windows CE), written from this
   project's callers (modHPiPAQ.vb, clsNetworkAdapters.vb, stubs/OpenNETCF/Win32.vb); built as
   lib/libcoredll.so by build.sh. Names arrive as Mono passes a VB Declare's String: 8-bit UTF-8
   text (Ansi), even for LoadLibraryW. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <sys/mman.h>
#ifndef MAP_32BIT
#define MAP_32BIT 0
#endif

static void *g_mods[16]; /* handle n is g_mods[n - 1], small enough for the caller's Integer */

/* "ipaqutil.dll" is the stand-in libipaqutil.so found next to this library. */
int LoadLibraryW(const char *name)
{
    Dl_info me;
    char path[4096], *slash;
    size_t n = strlen(name);
    int i;
    if (n > 4 && !strcasecmp(name + n - 4, ".dll")) n -= 4;
    if (!dladdr((void *)LoadLibraryW, &me) || !(slash = strrchr(me.dli_fname, '/'))) return 0;
    snprintf(path, sizeof path, "%.*s/lib%.*s.so", (int)(slash - me.dli_fname), me.dli_fname, (int)n, name);
    for (i = 0; i < 16; i++)
        if (!g_mods[i]) return (g_mods[i] = dlopen(path, RTLD_NOW)) ? i + 1 : 0;
    return 0;
}

int FreeLibrary(int h)
{
    if (h < 1 || h > 16 || !g_mods[h - 1]) return 0;
    dlclose(g_mods[h - 1]);
    g_mods[h - 1] = 0;
    return 1;
}

/* Power state per device name, kept while the process runs; a name not yet set is in
   PwrFullPowerOn (0). */
static struct { char name[320]; int state; } g_power[64];

static int *state_of(const char *name)
{
    int i;
    for (i = 0; i < 64 && g_power[i].name[0]; i++)
        if (!strcmp(g_power[i].name, name)) return &g_power[i].state;
    if (i == 64) return 0;
    snprintf(g_power[i].name, sizeof g_power[i].name, "%s", name);
    return &g_power[i].state;
}

int GetDevicePower(const char *name, int flags, int *state)
{
    int *p = state_of(name);
    *state = p ? *p : 0;
    return 0; /* ERROR_SUCCESS */
}

int SetDevicePower(const char *name, int flags, int state)
{
    int *p = state_of(name);
    if (!p) return 8; /* ERROR_NOT_ENOUGH_MEMORY */
    *p = state;
    return 0;
}

int DevicePowerNotify(const char *name, int state, int flags) { return 0; }

/* Fixed, zeroed memory below 2 GiB: the callers keep its addresses in 32 bits, as the handheld
   did. The 16 bytes before the block keep the mapping's size for LocalFree. */
void *LocalAlloc(unsigned flags, unsigned bytes)
{
    size_t len = (size_t)bytes + 16;
    unsigned char *p = mmap(0, len, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS | MAP_32BIT, -1, 0);
    if (p == MAP_FAILED) return 0;
    *(size_t *)p = len;
    return p + 16;
}

/* Returns 0 on success, as the handheld's does. */
void *LocalFree(void *mem)
{
    if (mem) {
        unsigned char *p = (unsigned char *)mem - 16;
        munmap(p, *(size_t *)p);
    }
    return 0;
}
