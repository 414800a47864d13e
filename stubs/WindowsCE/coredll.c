/* A stand-in for the Pocket PC's coredll.dll, the device's system library.
 *
 * Glue only. Mono finds this file as libcoredll.so when a DllImport or Declare names
 * "coredll.dll". Every export below calls a Visual Basic implementation in
 * Microsoft.WindowsCE.Forms.dll (the assembly that sits beside this library): on the first call
 * the library loads that assembly through Mono's embedding API and runs its
 * CoreDll.Register, which hands back one function pointer per export through
 * coredll_stub_set_function. The Windows "last error" lives here, per thread: the Visual Basic
 * side stores it with coredll_stub_set_last_error, and each export copies it into errno just
 * before returning, which is where Mono reads it for SetLastError imports (Err.LastDllError).
 *
 * Build: gcc -shared -fPIC -O2 -o libcoredll.so coredll.c -ldl
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <limits.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>

#define ERROR_CALL_NOT_IMPLEMENTED 120

/* The exports: return type, name, parameters (typed as the program declares them), arguments. */
#define COREDLL_FUNCTIONS(X)                                                                      \
    X(int, GetMessageW, (void *msg, void *hwnd, int min, int max), (msg, hwnd, min, max))         \
    X(int, PeekMessage, (void *msg, void *hwnd, int min, int max, int remove),                    \
      (msg, hwnd, min, max, remove))                                                              \
    X(int, TranslateMessage, (void *msg), (msg))                                                  \
    X(intptr_t, DispatchMessage, (void *msg), (msg))                                              \
    X(int, CryptEnumProviders, (int index, int reserved, int flags, int *type, void *name,        \
                                int *name_bytes),                                                 \
      (index, reserved, flags, type, name, name_bytes))                                           \
    X(int, CryptAcquireContext, (intptr_t *prov, void *container, void *provider, int type,       \
                                 int flags),                                                      \
      (prov, container, provider, type, flags))                                                   \
    X(int, CryptReleaseContext, (intptr_t prov, int flags), (prov, flags))                        \
    X(int, CryptGetProvParam, (intptr_t prov, int param, void *data, int *data_len, int flags),   \
      (prov, param, data, data_len, flags))                                                       \
    X(int, CryptCreateHash, (intptr_t prov, int alg, intptr_t key, int flags, intptr_t *hash),    \
      (prov, alg, key, flags, hash))                                                              \
    X(int, CryptHashData, (intptr_t hash, void *data, int data_len, int flags),                   \
      (hash, data, data_len, flags))                                                              \
    X(int, CryptDeriveKey, (intptr_t prov, int alg, intptr_t hash, int flags, intptr_t *key),     \
      (prov, alg, hash, flags, key))                                                              \
    X(int, CryptEncrypt, (intptr_t key, intptr_t hash, int final, int flags, void *data,          \
                          int *data_len, int buf_len),                                            \
      (key, hash, final, flags, data, data_len, buf_len))                                         \
    X(int, CryptDecrypt, (intptr_t key, intptr_t hash, int final, int flags, void *data,          \
                          int *data_len),                                                         \
      (key, hash, final, flags, data, data_len))                                                  \
    X(int, CryptDestroyHash, (intptr_t hash), (hash))                                             \
    X(int, CryptDestroyKey, (intptr_t key), (key))                                                \
    X(int, OpenClipboard, (void *owner), (owner))                                                 \
    X(int, CloseClipboard, (void), ())                                                            \
    X(int, EmptyClipboard, (void), ())                                                            \
    X(void *, SetClipboardData, (int format, void *mem), (format, mem))                           \
    X(void *, GetClipboardData, (int format), (format))                                           \
    X(void *, LocalAlloc, (int flags, int bytes), (flags, bytes))

/* PostQuitMessage returns nothing, so it is written out by hand below. */
static void (*impl_PostQuitMessage)(int exit_code);

#define DECLARE_SLOT(ret, name, params, args) static ret(*impl_##name) params;
COREDLL_FUNCTIONS(DECLARE_SLOT)

static __thread int last_error;
static int registered;

void coredll_stub_set_last_error(int code) { last_error = code; }

int coredll_stub_set_function(const char *name, void *fn)
{
#define SET_SLOT(ret, n, params, args)      \
    if (strcmp(name, #n) == 0) {            \
        impl_##n = (ret(*) params)fn;       \
        return 1;                           \
    }
    COREDLL_FUNCTIONS(SET_SLOT)
    if (strcmp(name, "PostQuitMessage") == 0) {
        impl_PostQuitMessage = (void (*)(int))fn;
        return 1;
    }
    return 0;
}

/* Loads Microsoft.WindowsCE.Forms.dll (beside this library) and runs CoreDll.Register. */
static void register_managed(void)
{
    void *(*domain_get)(void) = dlsym(RTLD_DEFAULT, "mono_domain_get");
    void *(*root_domain)(void) = dlsym(RTLD_DEFAULT, "mono_get_root_domain");
    void *(*assembly_open)(void *, const char *) = dlsym(RTLD_DEFAULT, "mono_domain_assembly_open");
    void *(*get_image)(void *) = dlsym(RTLD_DEFAULT, "mono_assembly_get_image");
    void *(*class_from_name)(void *, const char *, const char *) =
        dlsym(RTLD_DEFAULT, "mono_class_from_name");
    void *(*method_from_name)(void *, const char *, int) =
        dlsym(RTLD_DEFAULT, "mono_class_get_method_from_name");
    void *(*runtime_invoke)(void *, void *, void **, void **) =
        dlsym(RTLD_DEFAULT, "mono_runtime_invoke");
    Dl_info self;
    char path[PATH_MAX];
    char *slash;
    void *domain, *assembly, *klass, *method, *exc = NULL;

    if (!root_domain || !assembly_open || !get_image || !class_from_name || !method_from_name ||
        !runtime_invoke) {
        fprintf(stderr, "coredll stand-in: not running under Mono (embedding API not found)\n");
        return;
    }
    if (!dladdr((void *)register_managed, &self) || !self.dli_fname ||
        strlen(self.dli_fname) >= sizeof path) {
        fprintf(stderr, "coredll stand-in: cannot find where libcoredll.so was loaded from\n");
        return;
    }
    strcpy(path, self.dli_fname);
    slash = strrchr(path, '/');
    if (slash)
        slash[1] = '\0';
    else
        path[0] = '\0';
    if (strlen(path) + sizeof "Microsoft.WindowsCE.Forms.dll" > sizeof path)
        return;
    strcat(path, "Microsoft.WindowsCE.Forms.dll");

    /* The domain the calling code runs in; the root domain when there is none. */
    domain = domain_get ? domain_get() : NULL;
    if (!domain)
        domain = root_domain();
    assembly = assembly_open(domain, path);
    klass = assembly ? class_from_name(get_image(assembly), "Microsoft.WindowsCE.Forms", "CoreDll")
                     : NULL;
    method = klass ? method_from_name(klass, "Register", 0) : NULL;
    if (!method) {
        fprintf(stderr, "coredll stand-in: cannot load CoreDll.Register from %s\n", path);
        return;
    }
    runtime_invoke(method, NULL, NULL, &exc);
    if (exc)
        fprintf(stderr, "coredll stand-in: CoreDll.Register threw an exception\n");
    else
        registered = 1;
}

static int ready(void)
{
    static pthread_once_t once = PTHREAD_ONCE_INIT;
    pthread_once(&once, register_managed);
    return registered;
}

static void missing(const char *name)
{
    fprintf(stderr, "coredll stand-in: %s is not available\n", name);
    last_error = ERROR_CALL_NOT_IMPLEMENTED;
}

#define DEFINE_EXPORT(ret, name, params, args) \
    ret name params                            \
    {                                          \
        ret result = 0;                        \
        if (ready() && impl_##name)            \
            result = impl_##name args;         \
        else                                   \
            missing(#name);                    \
        errno = last_error;                    \
        return result;                         \
    }
COREDLL_FUNCTIONS(DEFINE_EXPORT)

void PostQuitMessage(int exit_code)
{
    if (ready() && impl_PostQuitMessage)
        impl_PostQuitMessage(exit_code);
    else
        missing("PostQuitMessage");
    errno = last_error;
}
