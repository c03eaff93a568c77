/* Stand-in for kernel32.dll's module loader (LoadLibrary / GetProcAddress) on Linux under Mono.
   Mapped by the dllmap of an assembly (SelraBex.dll.config: dll="kernel32"), it lets code that loads
   a Windows DLL by name at run time (001's DPOSInitialize: "DPOSDRV.dll", "ColetaPinpad.dll") bind
   the Linux stand-ins built from stubs/: "X.dll" is opened as lib<X>.so from this library's own
   folder (beside the assembly), then as lib<X>.so and X through the usual dlopen search. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <string.h>
#include <stdio.h>
#include "journal.h"

static void *abre(const char *nome)
{
    Dl_info info;
    char pasta[1024] = "", base[256], caminho[1536];
    const char *barra = strrchr(nome, '\\');
    const char *b = barra ? barra + 1 : (strrchr(nome, '/') ? strrchr(nome, '/') + 1 : nome);
    size_t n = strlen(b);
    void *h;
    if (n >= sizeof base) return NULL;
    strcpy(base, b);
    if (n > 4 && strcasecmp(base + n - 4, ".dll") == 0) base[n - 4] = 0;
    if (dladdr((void *)abre, &info) && info.dli_fname && strrchr(info.dli_fname, '/')) {
        snprintf(pasta, sizeof pasta, "%s", info.dli_fname);
        *strrchr(pasta, '/') = 0;
        snprintf(caminho, sizeof caminho, "%s/lib%s.so", pasta, base);
        if ((h = dlopen(caminho, RTLD_NOW)) != NULL) return h;
    }
    snprintf(caminho, sizeof caminho, "lib%s.so", base);
    if ((h = dlopen(caminho, RTLD_NOW)) != NULL) return h;
    return dlopen(nome, RTLD_NOW);
}

void *LoadLibrary(const char *nome)
{
    void *h = nome ? abre(nome) : NULL;
    journal("kernel32", "LoadLibrary(%s) = %s", nome ? nome : "(null)", h ? "carregada" : dlerror());
    return h;
}

void *GetProcAddress(void *modulo, const char *funcao)
{
    return (modulo && funcao) ? dlsym(modulo, funcao) : NULL;
}
