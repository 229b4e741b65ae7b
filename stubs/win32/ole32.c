/* Stand-in for the Windows shell's ShellLink COM class (CLSID 00021401-0000-0000-C000-000000000046),
   the one COM class that the Setup's Finished page and the DMM Tool's Connection > Create shortcut
   make. Mono on Linux answers Activator.CreateInstance of a COM type with CoCreateInstance from
   ole32.dll; built as libole32.so (ole32.targets) and found on LD_LIBRARY_PATH, this library serves
   that call. The object serves IUnknown, IShellLinkW and IPersistFile through vtables in the slot
   order of TelviZa.Core.NativeTypes. The setters keep their strings (UTF-16 from Mono), and
   IPersistFile.Save writes them to the file it is given as plain text, one field a line. Every other
   slot answers E_NOTIMPL, every other class REGDB_E_CLASSNOTREG. */
#include <errno.h>
#include <stddef.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef int32_t HRESULT;
typedef uint16_t WCHAR;
typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;

#define S_OK                  ((HRESULT)0)
#define E_NOTIMPL             ((HRESULT)0x80004001)
#define E_NOINTERFACE         ((HRESULT)0x80004002)
#define E_POINTER             ((HRESULT)0x80004003)
#define E_FAIL                ((HRESULT)0x80004005)
#define E_OUTOFMEMORY         ((HRESULT)0x8007000E)
#define ERROR_PATH_NOT_FOUND  ((HRESULT)0x80070003)
#define ERROR_ACCESS_DENIED   ((HRESULT)0x80070005)
#define REGDB_E_CLASSNOTREG   ((HRESULT)0x80040154)

/* The GUIDs used here all end in -0000-0000-C000-000000000046 and differ in their first part. */
#define IID_IUNKNOWN      0x00000000u
#define IID_IPERSISTFILE  0x0000010Bu
#define CLSID_SHELLLINK   0x00021401u
#define IID_ISHELLLINKW   0x000214F9u

static int is_guid(const GUID *g, uint32_t d1)
{
    static const uint8_t tail[8] = { 0xC0, 0, 0, 0, 0, 0, 0, 0x46 };
    return g && g->d1 == d1 && g->d2 == 0 && g->d3 == 0 && memcmp(g->d4, tail, 8) == 0;
}

enum { PATH, ARGUMENTS, WORKING_DIRECTORY, DESCRIPTION, ICON_LOCATION, FIELDS };
static const char *field_names[FIELDS] = { "Path", "Arguments", "WorkingDirectory", "Description", "IconLocation" };

typedef struct {
    void **link_vtbl;   /* IUnknown and IShellLinkW */
    void **file_vtbl;   /* IPersistFile */
    int refs;
    char *fields[FIELDS];
    int icon_index;
} ShellLink;

static ShellLink *from_link(void *this) { return (ShellLink *)this; }
static ShellLink *from_file(void *this) { return (ShellLink *)((char *)this - offsetof(ShellLink, file_vtbl)); }

/* UTF-16 to a new UTF-8 string (surrogate pairs joined). */
static char *to_utf8(const WCHAR *s)
{
    static const WCHAR empty = 0;
    size_t n = 0, i, o = 0;
    char *r;
    if (!s) s = &empty;
    while (s[n]) n++;
    r = malloc(n * 3 + 1);
    if (!r) return NULL;
    for (i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        if (c < 0x80) r[o++] = (char)c;
        else if (c < 0x800) { r[o++] = (char)(0xC0 | c >> 6); r[o++] = (char)(0x80 | (c & 0x3F)); }
        else if (c < 0x10000) { r[o++] = (char)(0xE0 | c >> 12); r[o++] = (char)(0x80 | (c >> 6 & 0x3F)); r[o++] = (char)(0x80 | (c & 0x3F)); }
        else { r[o++] = (char)(0xF0 | c >> 18); r[o++] = (char)(0x80 | (c >> 12 & 0x3F)); r[o++] = (char)(0x80 | (c >> 6 & 0x3F)); r[o++] = (char)(0x80 | (c & 0x3F)); }
    }
    r[o] = 0;
    return r;
}

static HRESULT set_field(ShellLink *link, int field, const WCHAR *value)
{
    char *s = to_utf8(value);
    if (!s) return E_OUTOFMEMORY;
    free(link->fields[field]);
    link->fields[field] = s;
    return S_OK;
}

/* IUnknown, the same object behind both vtables. */
static HRESULT query_interface(ShellLink *link, const GUID *iid, void **out)
{
    if (!out) return E_POINTER;
    if (is_guid(iid, IID_IUNKNOWN) || is_guid(iid, IID_ISHELLLINKW)) *out = &link->link_vtbl;
    else if (is_guid(iid, IID_IPERSISTFILE)) *out = &link->file_vtbl;
    else { *out = NULL; return E_NOINTERFACE; }
    link->refs++;
    return S_OK;
}

static uint32_t release(ShellLink *link)
{
    int i, refs = --link->refs;
    if (refs == 0) {
        for (i = 0; i < FIELDS; i++) free(link->fields[i]);
        free(link);
    }
    return (uint32_t)refs;
}

static HRESULT link_query_interface(void *this, const GUID *iid, void **out) { return query_interface(from_link(this), iid, out); }
static uint32_t link_add_ref(void *this) { return (uint32_t)++from_link(this)->refs; }
static uint32_t link_release(void *this) { return release(from_link(this)); }
static HRESULT file_query_interface(void *this, const GUID *iid, void **out) { return query_interface(from_file(this), iid, out); }
static uint32_t file_add_ref(void *this) { return (uint32_t)++from_file(this)->refs; }
static uint32_t file_release(void *this) { return release(from_file(this)); }

static HRESULT not_implemented(void) { return E_NOTIMPL; }

/* IShellLinkW: the setters the two callers use. */
static HRESULT set_description(void *this, const WCHAR *s) { return set_field(from_link(this), DESCRIPTION, s); }
static HRESULT set_working_directory(void *this, const WCHAR *s) { return set_field(from_link(this), WORKING_DIRECTORY, s); }
static HRESULT set_arguments(void *this, const WCHAR *s) { return set_field(from_link(this), ARGUMENTS, s); }
static HRESULT set_path(void *this, const WCHAR *s) { return set_field(from_link(this), PATH, s); }
static HRESULT set_icon_location(void *this, const WCHAR *s, int index)
{
    from_link(this)->icon_index = index;
    return set_field(from_link(this), ICON_LOCATION, s);
}

/* IPersistFile.Save: the fields, one a line, as "Name=value"; the icon location with its index. */
static HRESULT save(void *this, const WCHAR *file_name, int remember)
{
    ShellLink *link = from_file(this);
    char *name = to_utf8(file_name);
    FILE *f;
    int i, failed;
    (void)remember;
    if (!name) return E_OUTOFMEMORY;
    f = fopen(name, "w");
    free(name);
    if (!f) return errno == ENOENT || errno == ENOTDIR ? ERROR_PATH_NOT_FOUND : errno == EACCES ? ERROR_ACCESS_DENIED : E_FAIL;
    for (i = 0; i < FIELDS; i++) {
        fprintf(f, "%s=%s", field_names[i], link->fields[i] ? link->fields[i] : "");
        if (i == ICON_LOCATION) fprintf(f, ",%d", link->icon_index);
        fputc('\n', f);
    }
    failed = ferror(f);
    return fclose(f) != 0 || failed ? E_FAIL : S_OK;
}

static void *link_vtbl[] = {
    link_query_interface, link_add_ref, link_release,
    not_implemented,        /* GetPath */
    not_implemented,        /* GetIDList */
    not_implemented,        /* SetIDList */
    not_implemented,        /* GetDescription */
    set_description,
    not_implemented,        /* GetWorkingDirectory */
    set_working_directory,
    not_implemented,        /* GetArguments */
    set_arguments,
    not_implemented,        /* GetHotkey */
    not_implemented,        /* SetHotkey */
    not_implemented,        /* GetShowCmd */
    not_implemented,        /* SetShowCmd */
    not_implemented,        /* GetIconLocation */
    set_icon_location,
    not_implemented,        /* SetRelativePath */
    not_implemented,        /* Resolve */
    set_path,
};

static void *file_vtbl[] = {
    file_query_interface, file_add_ref, file_release,
    not_implemented,        /* GetClassID */
    not_implemented,        /* IsDirty */
    not_implemented,        /* Load */
    save,
    not_implemented,        /* SaveCompleted */
    not_implemented,        /* GetCurFile */
};

HRESULT CoCreateInstance(const GUID *clsid, void *outer, uint32_t context, const GUID *iid, void **out)
{
    ShellLink *link;
    HRESULT hr;
    (void)outer; (void)context;
    if (!out) return E_POINTER;
    *out = NULL;
    if (!is_guid(clsid, CLSID_SHELLLINK)) return REGDB_E_CLASSNOTREG;
    link = calloc(1, sizeof *link);
    if (!link) return E_OUTOFMEMORY;
    link->link_vtbl = link_vtbl;
    link->file_vtbl = file_vtbl;
    link->refs = 1;
    hr = query_interface(link, iid, out);
    release(link);
    return hr;
}
