/* Stand-in for ole32.dll's CoCreateInstance and the Windows shell's link object (CLSID_ShellLink), for the suite's
 * CShellLink classes (002 InstallDORDALIO) under Mono, whose COM interop loads "ole32" (libole32.so through
 * LD_LIBRARY_PATH; stubs/env.sh builds it). The object offers IShellLinkA and IPersistFile; Save writes the shortcut
 * as a small text file ([InternetShortcut]-like lines: Target, Arguments, WorkingDirectory, Description, Icon) at the
 * given Windows path where Mono (MONO_IOMAP=all) puts it: in the folder as Directory.CreateDirectory names it (the
 * whole "\"-path as one name, e.g. "C:\ProgramData\...\Programs\X" in the current folder), else at the path with
 * "\" as "/". Other classes are not registered (REGDB_E_CLASSNOTREG). */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stddef.h>

typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;
typedef int32_t HRESULT;
#define S_OK 0
#define S_FALSE 1
#define E_NOINTERFACE ((HRESULT)0x80004002)
#define E_NOTIMPL ((HRESULT)0x80004001)
#define E_FAIL ((HRESULT)0x80004005)
#define REGDB_E_CLASSNOTREG ((HRESULT)0x80040154)

static int is_guid(const GUID *g, uint32_t d1) {
    static const uint8_t tail[8] = {0xC0, 0, 0, 0, 0, 0, 0, 0x46};
    return g->d1 == d1 && g->d2 == 0 && g->d3 == 0 && memcmp(g->d4, tail, 8) == 0;
}

typedef struct {
    void **link_vtbl;   /* IShellLinkA (and IUnknown) */
    void **file_vtbl;   /* IPersistFile */
    int refs;
    char path[1024], args[1024], dir[1024], desc[1024], icon[1024];
    int icon_index, show_cmd;
    int16_t hotkey;
} Link;

#define FROM_FILE(p) ((Link *)((char *)(p) - offsetof(Link, file_vtbl)))

static HRESULT query(Link *l, const GUID *iid, void **out) {
    if (is_guid(iid, 0x00000000) || is_guid(iid, 0x000214EE)) *out = &l->link_vtbl;
    else if (is_guid(iid, 0x0000010b) || is_guid(iid, 0x0000010c)) *out = &l->file_vtbl;
    else { *out = NULL; return E_NOINTERFACE; }
    l->refs++;
    return S_OK;
}
static uint32_t release(Link *l) { int r = --l->refs; if (r == 0) free(l); return r; }
static void copy(char *to, const char *from) { snprintf(to, 1024, "%s", from ? from : ""); }
static HRESULT get(char *to, int cch, const char *from) { if (to && cch > 0) snprintf(to, cch, "%s", from); return S_OK; }

/* IShellLinkA */
static HRESULT L_QI(Link *l, const GUID *iid, void **out) { return query(l, iid, out); }
static uint32_t L_AddRef(Link *l) { return ++l->refs; }
static uint32_t L_Release(Link *l) { return release(l); }
static HRESULT L_GetPath(Link *l, char *s, int cch, void *fd, int flags) { return get(s, cch, l->path); }
static HRESULT L_GetIDList(Link *l, void *p) { return E_NOTIMPL; }
static HRESULT L_SetIDList(Link *l, int p) { return E_NOTIMPL; }
static HRESULT L_GetDescription(Link *l, char *s, int cch) { return get(s, cch, l->desc); }
static HRESULT L_SetDescription(Link *l, const char *s) { copy(l->desc, s); return S_OK; }
static HRESULT L_GetWorkingDirectory(Link *l, char *s, int cch) { return get(s, cch, l->dir); }
static HRESULT L_SetWorkingDirectory(Link *l, const char *s) { copy(l->dir, s); return S_OK; }
static HRESULT L_GetArguments(Link *l, char *s, int cch) { return get(s, cch, l->args); }
static HRESULT L_SetArguments(Link *l, const char *s) { copy(l->args, s); return S_OK; }
static HRESULT L_GetHotkey(Link *l, int16_t *k) { *k = l->hotkey; return S_OK; }
static HRESULT L_SetHotkey(Link *l, int16_t k) { l->hotkey = k; return S_OK; }
static HRESULT L_GetShowCmd(Link *l, int *c) { *c = l->show_cmd; return S_OK; }
static HRESULT L_SetShowCmd(Link *l, int c) { l->show_cmd = c; return S_OK; }
static HRESULT L_GetIconLocation(Link *l, char *s, int cch, int *i) { *i = l->icon_index; return get(s, cch, l->icon); }
static HRESULT L_SetIconLocation(Link *l, const char *s, int i) { copy(l->icon, s); l->icon_index = i; return S_OK; }
static HRESULT L_SetRelativePath(Link *l, const char *s, int r) { return S_OK; }
static HRESULT L_Resolve(Link *l, void *hwnd, int flags) { return S_OK; }
static HRESULT L_SetPath(Link *l, const char *s) { copy(l->path, s); return S_OK; }

/* IPersistFile */
static HRESULT F_QI(void *p, const GUID *iid, void **out) { return query(FROM_FILE(p), iid, out); }
static uint32_t F_AddRef(void *p) { return ++FROM_FILE(p)->refs; }
static uint32_t F_Release(void *p) { return release(FROM_FILE(p)); }
static HRESULT F_GetClassID(void *p, GUID *c) { return E_NOTIMPL; }
static HRESULT F_IsDirty(void *p) { return S_FALSE; }
static HRESULT F_Load(void *p, const uint16_t *name, int mode) { return E_NOTIMPL; }
static HRESULT F_Save(void *p, const uint16_t *name, int remember) {
    Link *l = FROM_FILE(p);
    char file[1024];
    int n = 0;
    if (!name) return E_FAIL;
    for (; *name && n < 1023; name++) file[n++] = (char)(*name < 128 ? *name : '_');
    file[n] = 0;
    char *last = strrchr(file, '\\'), *c;
    if (last) *last = '/';
    FILE *f = fopen(file, "w");
    if (!f) {
        for (c = file; *c; c++) if (*c == '\\') *c = '/';
        f = fopen(file, "w");
    }
    if (!f) return E_FAIL;
    fprintf(f, "[Shortcut]\nTarget=%s\nArguments=%s\nWorkingDirectory=%s\nDescription=%s\nIcon=%s,%d\nShowCmd=%d\n",
            l->path, l->args, l->dir, l->desc, l->icon, l->icon_index, l->show_cmd);
    fclose(f);
    return S_OK;
}
static HRESULT F_SaveCompleted(void *p, const uint16_t *name) { return S_OK; }
static HRESULT F_GetCurFile(void *p, uint16_t **name) { return E_NOTIMPL; }

static void *link_vtbl[] = { L_QI, L_AddRef, L_Release, L_GetPath, L_GetIDList, L_SetIDList, L_GetDescription,
    L_SetDescription, L_GetWorkingDirectory, L_SetWorkingDirectory, L_GetArguments, L_SetArguments, L_GetHotkey,
    L_SetHotkey, L_GetShowCmd, L_SetShowCmd, L_GetIconLocation, L_SetIconLocation, L_SetRelativePath, L_Resolve,
    L_SetPath };
static void *file_vtbl[] = { F_QI, F_AddRef, F_Release, F_GetClassID, F_IsDirty, F_Load, F_Save, F_SaveCompleted,
    F_GetCurFile };

HRESULT CoCreateInstance(const GUID *clsid, void *outer, uint32_t context, const GUID *iid, void **out) {
    *out = NULL;
    if (!is_guid(clsid, 0x00021401)) return REGDB_E_CLASSNOTREG;
    Link *l = calloc(1, sizeof(Link));
    l->link_vtbl = link_vtbl;
    l->file_vtbl = file_vtbl;
    l->show_cmd = 1;
    HRESULT hr = query(l, iid, out);
    if (hr != S_OK) free(l);
    return hr;
}

void CoTaskMemFree(void *p) { free(p); }
