/* Stand-in for Windows CE's coredll.dll: a thin native export layer built into libcoredll.so.
 * Each export takes the arguments as NorriNor.General's declarations pass them and hands the call
 * on, through Mono's embedding API, to the Visual Basic stand-in (CoredllStandIn.dll, found
 * beside this file), where the work is done. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>

typedef struct _Mono Mono;
extern Mono *mono_get_root_domain(void);
extern Mono *mono_domain_assembly_open(Mono *domain, const char *name);
extern Mono *mono_assembly_get_image(Mono *assembly);
extern Mono *mono_class_from_name(Mono *image, const char *name_space, const char *name);
extern Mono *mono_class_get_method_from_name(Mono *klass, const char *name, int param_count);
extern Mono *mono_runtime_invoke(Mono *method, void *obj, void **params, Mono **exc);
extern void *mono_object_unbox(Mono *obj);
extern Mono *mono_object_to_string(Mono *obj, Mono **exc);
extern char *mono_string_to_utf8(Mono *string);

static Mono *standin;

/* Calls the stand-in's Shared method of that name; gives a pointer to its result, zero for a
 * Sub or where the method threw. */
static void *call(const char *name, int argc, void **args)
{
    static int64_t zero;
    Mono *exc = NULL, *result;
    if (!standin) {
        Dl_info self;
        char path[4096];
        dladdr((void *)call, &self);
        snprintf(path, sizeof path, "%s", self.dli_fname);
        strcpy(strrchr(path, '/') ? strrchr(path, '/') + 1 : path, "CoredllStandIn.dll");
        standin = mono_class_from_name(mono_assembly_get_image(mono_domain_assembly_open(mono_get_root_domain(), path)), "CoredllStandIn", "Coredll");
    }
    result = mono_runtime_invoke(mono_class_get_method_from_name(standin, name, argc), NULL, args, &exc);
    if (exc) {
        fprintf(stderr, "coredll stand-in: %s: %s\n", name, mono_string_to_utf8(mono_object_to_string(exc, NULL)));
        return &zero;
    }
    return result ? mono_object_unbox(result) : &zero;
}

#define INT(name, argc, ...) (*(int *)call(name, argc, (void *[]){__VA_ARGS__}))
#define PTR(name, argc, ...) (*(void **)call(name, argc, (void *[]){__VA_ARGS__}))

int RegCreateKeyExW(int hkey, const char *subkey, int reserved, int cls, int options, int sam, int security, int *result, int disposition)
{ return INT("RegCreateKeyExW", 3, &hkey, &subkey, &result); }

int RegOpenKeyExW(int hkey, const char *subkey, int options, int sam, int *result)
{ return INT("RegOpenKeyExW", 3, &hkey, &subkey, &result); }

/* data is a char* for REG_SZ and an int* for REG_DWORD; size is not needed. */
int RegSetValueExW(int hkey, const char *name, int reserved, int type, void *data, intptr_t size)
{ return INT("RegSetValueExW", 4, &hkey, &name, &type, &data); }

int RegQueryValueExW(int hkey, const char *name, int *reserved, int *type, void *data, int *size)
{ return INT("RegQueryValueExW", 5, &hkey, &name, &type, &data, &size); }

int RegCloseKey(int hkey)
{ return INT("RegCloseKey", 1, &hkey); }

int PlaySound(void *sound, void *module, int flags)
{ return INT("PlaySound", 2, &sound, &flags); }

int waveOutGetVolume(int device, int *volume)
{ return INT("waveOutGetVolume", 1, &volume); }

int waveOutSetVolume(int device, int volume)
{ return INT("waveOutSetVolume", 1, &volume); }

/* update asks for the latest status rather than a cached one; the stand-in always reads it anew. */
int GetSystemPowerStatusEx(void *status, int update)
{ return INT("GetSystemPowerStatusEx", 1, &status); }

int CeRunAppAtTime(const char *app, void *time)
{ return INT("CeRunAppAtTime", 2, &app, &time); }

int CeRunAppAtEvent(const char *app, int event)
{ return INT("CeRunAppAtEvent", 2, &app, &event); }

/* The stand-in answers with an error code, which becomes the last error (errno under Mono). */
int KernelIoControl(int code, void *in, int in_size, void *out, int out_size, int *returned)
{
    int error = INT("KernelIoControl", 4, &code, &out, &out_size, &returned);
    errno = error;
    return error == 0;
}

void *LocalAlloc(int flags, int size)
{ return PTR("LocalAlloc", 2, &flags, &size); }

void *LocalFree(void *memory)
{ call("LocalFree", 1, (void *[]){&memory}); return NULL; }

int ShellExecuteEx(void *info)
{ return INT("ShellExecuteEx", 1, &info); }

void SystemIdleTimerReset(void)
{ call("SystemIdleTimerReset", 0, NULL); }

int SHCreateShortcut(const char *shortcut, const char *target)
{ return INT("SHCreateShortcut", 2, &shortcut, &target); }

int CheckPassword(const char *password)
{ return INT("CheckPassword", 1, &password); }

int CryptAcquireContext(void **provider, const char *container, const char *name, int type, int flags)
{ return INT("CryptAcquireContext", 1, &provider); }

int CryptGenRandom(void *provider, int length, void *buffer)
{ return INT("CryptGenRandom", 3, &provider, &length, &buffer); }

int CryptReleaseContext(void *provider, int flags)
{ return INT("CryptReleaseContext", 1, &provider); }

void *GetCapture(void)
{ return PTR("GetCapture", 0, NULL); }

void *GetWindow(void *hwnd, int command)
{ return PTR("GetWindow", 2, &hwnd, &command); }

int GetWindowTextLength(void *hwnd)
{ return INT("GetWindowTextLength", 1, &hwnd); }

int GetWindowText(void *hwnd, void *buffer, int count)
{ return INT("GetWindowText", 3, &hwnd, &buffer, &count); }

int IsWindowVisible(void *hwnd)
{ return INT("IsWindowVisible", 1, &hwnd); }

int GetWindowLongW(void *hwnd, int index)
{ return INT("GetWindowLongW", 2, &hwnd, &index); }

int SetWindowLongW(void *hwnd, int index, int style)
{ return INT("SetWindowLongW", 3, &hwnd, &index, &style); }

int SendMessageW(void *hwnd, int message, int wparam, int lparam)
{ return INT("SendMessageW", 4, &hwnd, &message, &wparam, &lparam); }
