/* Stand-in for Windows' user32 and uxtheme under Mono. Each function that the project declares
 * and calls hands its arguments to the Shared function of the same name in the Visual Basic class
 * User32 (User32Stub.dll, which lies beside this library), through Mono's embedding API that the
 * mono executable exports. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>

typedef struct { int32_t x, y; } POINT;

void *mono_get_root_domain(void);
void *mono_domain_get(void);
void *mono_thread_attach(void *domain);
void *mono_domain_assembly_open(void *domain, const char *name);
void *mono_assembly_get_image(void *assembly);
void *mono_class_from_name(void *image, const char *name_space, const char *name);
void *mono_class_get_method_from_name(void *klass, const char *name, int param_count);
void *mono_runtime_invoke(void *method, void *obj, void **params, void **exc);
void *mono_object_unbox(void *obj);
void *mono_object_to_string(void *obj, void **exc);
char *mono_string_to_utf8(void *string);

static void *stub_domain, *stub_class;

/* Calls User32.name, in the caller's application domain, with the given arguments; returns the
 * boxed result, or NULL. */
static void *invoke(const char *name, int count, void **args)
{
    void *domain = mono_domain_get(), *exc = NULL, *result;
    if (!domain) {
        domain = mono_get_root_domain();
        mono_thread_attach(domain);
    }
    if (domain != stub_domain) {
        stub_domain = domain;
        Dl_info info;
        char path[4096];
        char *slash;
        dladdr((void *)invoke, &info);
        snprintf(path, sizeof path - 16, "%s", info.dli_fname);
        slash = strrchr(path, '/');
        strcpy(slash ? slash + 1 : path, "User32Stub.dll");
        stub_class = mono_class_from_name(
            mono_assembly_get_image(mono_domain_assembly_open(domain, path)), "", "User32");
    }
    result = mono_runtime_invoke(mono_class_get_method_from_name(stub_class, name, count),
                                 NULL, args, &exc);
    if (exc) {
        fprintf(stderr, "user32 stand-in: %s: %s\n", name,
                mono_string_to_utf8(mono_object_to_string(exc, NULL)));
        return NULL;
    }
    return result;
}

static int32_t as_int(void *result) { return result ? *(int32_t *)mono_object_unbox(result) : 0; }
static intptr_t as_ptr(void *result) { return result ? *(intptr_t *)mono_object_unbox(result) : 0; }

/* wParam is an index or a count in every call the project makes: its low 32 bits are read. */
intptr_t SendMessage(intptr_t hWnd, int32_t msg, int32_t wParam, intptr_t lParam)
{ void *a[] = {&hWnd, &msg, &wParam, &lParam}; return as_ptr(invoke("SendMessage", 4, a)); }
int32_t GetWindowLong(intptr_t hWnd, int32_t index)
{ void *a[] = {&hWnd, &index}; return as_int(invoke("GetWindowLong", 2, a)); }
int32_t SetWindowLong(intptr_t hWnd, int32_t index, int32_t value)
{ void *a[] = {&hWnd, &index, &value}; return as_int(invoke("SetWindowLong", 3, a)); }
int32_t IsWindowVisible(intptr_t hWnd)
{ void *a[] = {&hWnd}; return as_int(invoke("IsWindowVisible", 1, a)); }
int32_t ShowWindow(intptr_t hWnd, int32_t cmd)
{ void *a[] = {&hWnd, &cmd}; return as_int(invoke("ShowWindow", 2, a)); }
int32_t RedrawWindow(intptr_t hWnd, int32_t rect, int32_t region, int32_t flags)
{ void *a[] = {&hWnd, &rect, &region, &flags}; return as_int(invoke("RedrawWindow", 4, a)); }
int32_t SetWindowTheme(intptr_t hWnd, intptr_t name, intptr_t list)
{ void *a[] = {&hWnd, &name, &list}; return as_int(invoke("SetWindowTheme", 3, a)); }
int32_t GetUpdateRect(intptr_t hWnd, intptr_t rect, int32_t erase)
{ void *a[] = {&hWnd, &rect, &erase}; return as_int(invoke("GetUpdateRect", 3, a)); }
intptr_t BeginPaint(intptr_t hWnd, intptr_t paint)
{ void *a[] = {&hWnd, &paint}; return as_ptr(invoke("BeginPaint", 2, a)); }
int32_t EndPaint(intptr_t hWnd, intptr_t paint)
{ void *a[] = {&hWnd, &paint}; return as_int(invoke("EndPaint", 2, a)); }
int32_t GetCursorPos(intptr_t point)
{ void *a[] = {&point}; return as_int(invoke("GetCursorPos", 1, a)); }
int32_t ScreenToClient(intptr_t hWnd, intptr_t point)
{ void *a[] = {&hWnd, &point}; return as_int(invoke("ScreenToClient", 2, a)); }
int32_t GetAsyncKeyState(int32_t key)
{ void *a[] = {&key}; return as_int(invoke("GetAsyncKeyState", 1, a)); }
intptr_t WindowFromPoint(POINT point)
{ void *a[] = {&point}; return as_ptr(invoke("WindowFromPoint", 1, a)); }
int32_t EnumChildWindows(intptr_t parent, intptr_t callback, int32_t lParam)
{ void *a[] = {&parent, &callback, &lParam}; return as_int(invoke("EnumChildWindows", 3, a)); }
