/*
 * Stand-in for Word and Excel, not either program: a native library that Mono finds as
 * libole32.so when DocManager creates Word or Excel by CLSID. CoCreateInstance hands out a small
 * Word or Excel application object whose vtables hold the members that the project's interop
 * interfaces declare (slot 7 onwards, in their declared order, a property's get before its set).
 * Flags are held and read back; the saves hand the real conversion on to LibreOffice, run
 * headless with a profile folder of its own. A failed conversion returns a failing HRESULT.
 */
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/wait.h>
#include <unistd.h>

typedef int32_t HRESULT;
typedef int16_t VARIANT_BOOL;
typedef uint16_t *BSTR;
typedef struct { uint32_t d1; uint16_t d2, d3; uint8_t d4[8]; } GUID;
typedef struct {  /* rec only pads the union to VARIANT's 16 bytes */
    uint16_t vt, r1, r2, r3;
    union { int32_t l; BSTR s; struct { void *p1, *p2; } rec; } u;
} VARIANT;

#define S_OK 0
#define E_NOINTERFACE ((HRESULT)0x80004002)
#define E_POINTER ((HRESULT)0x80004003)
#define E_NOTIMPL ((HRESULT)0x80004001)
#define E_FAIL ((HRESULT)0x80004005)
#define E_INVALIDARG ((HRESULT)0x80070057)
#define CLASS_E_CLASSNOTAVAILABLE ((HRESULT)0x80040111)
#define VT_EMPTY 0
#define VT_I4 3
#define VT_BSTR 8

/* Every object: its vtable, a thread-safe count, the one interface Guid it answers, and what
 * it owns. */
typedef struct Obj {
    void **vtbl;
    int refs;
    const GUID *iid;
    struct Obj *owner;      /* held while this object lives: the object that made it */
    struct Obj *child;      /* Documents or Workbooks of an application */
    struct Obj *options;    /* Word's Options */
    char *path;             /* the opened file */
    VARIANT_BOOL flags[4];  /* per object: document flags, options, or DisplayAlerts */
    int32_t noproofing;
} Obj;

static const GUID IID_IUnknown = {0x00000000, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_IDispatch = {0x00020400, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID CLSID_Word = {0x000209FF, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID CLSID_Excel = {0x00024500, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_WordApplication = {0x00020970, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_Documents = {0x0002096C, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_Document = {0x0002096B, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_Range = {0x0002095E, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_Options = {0x000209B7, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_ExcelApplication = {0x000208D5, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_Workbooks = {0x000208DB, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_Workbook = {0x000208DA, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};

/* ---- IUnknown and IDispatch, shared by every object ---- */

static uint32_t AddRef(Obj *o) { return (uint32_t)__atomic_add_fetch(&o->refs, 1, __ATOMIC_SEQ_CST); }

static uint32_t Release(Obj *o)
{
    int n = __atomic_sub_fetch(&o->refs, 1, __ATOMIC_SEQ_CST);
    if (n == 0) {
        if (o->owner) Release(o->owner);
        if (o->child) Release(o->child);
        if (o->options) Release(o->options);
        free(o->path);
        free(o);
    }
    return (uint32_t)n;
}

static HRESULT QueryInterface(Obj *o, const GUID *iid, void **out)
{
    if (!out) return E_POINTER;
    if (!memcmp(iid, &IID_IUnknown, sizeof(GUID)) || !memcmp(iid, &IID_IDispatch, sizeof(GUID)) ||
        !memcmp(iid, o->iid, sizeof(GUID))) {
        AddRef(o);
        *out = o;
        return S_OK;
    }
    *out = NULL;
    return E_NOINTERFACE;
}

static HRESULT NotImplemented(void) { return E_NOTIMPL; }

#define UNKNOWN_AND_DISPATCH (void *)QueryInterface, (void *)AddRef, (void *)Release, \
    (void *)NotImplemented, (void *)NotImplemented, (void *)NotImplemented, (void *)NotImplemented

static Obj *NewObj(void **vtbl, const GUID *iid, Obj *owner)
{
    Obj *o = calloc(1, sizeof(Obj));
    o->vtbl = vtbl;
    o->refs = 1;
    o->iid = iid;
    if (owner) AddRef(o->owner = owner);
    return o;
}

static HRESULT HandOut(Obj *o, Obj **out)
{
    if (!out) return E_POINTER;
    AddRef(o);
    *out = o;
    return S_OK;
}

/* ---- strings: Mono's BSTR is UTF-16 after a 4-byte byte length, malloc'd at p - 4 ---- */

static char *Utf8(const uint16_t *s)
{
    size_t n = 0, i, j = 0;
    while (s[n]) n++;
    char *r = malloc(n * 3 + 1);
    for (i = 0; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n) c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        if (c == '\\') c = '/';  /* Word and Excel take Windows paths */
        if (c < 0x80) r[j++] = (char)c;
        else if (c < 0x800) { r[j++] = 0xC0 | (c >> 6); r[j++] = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { r[j++] = 0xE0 | (c >> 12); r[j++] = 0x80 | ((c >> 6) & 0x3F); r[j++] = 0x80 | (c & 0x3F); }
        else { r[j++] = 0xF0 | (c >> 18); r[j++] = 0x80 | ((c >> 12) & 0x3F); r[j++] = 0x80 | ((c >> 6) & 0x3F); r[j++] = 0x80 | (c & 0x3F); }
    }
    r[j] = 0;
    return r;
}

static BSTR NewBstr(const char *s)
{
    size_t i = 0, n = 0;
    uint8_t *p = malloc(4 + strlen(s) * 2 + 2);
    uint16_t *w = (uint16_t *)(p + 4);
    while (s[i]) {
        uint32_t c = (uint8_t)s[i++];
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (more) c &= 0x3F >> more;
        while (more-- > 0 && s[i]) c = (c << 6) | (s[i++] & 0x3F);
        if (c >= 0x10000) { c -= 0x10000; w[n++] = 0xD800 + (c >> 10); w[n++] = 0xDC00 + (c & 0x3FF); }
        else w[n++] = (uint16_t)c;
    }
    w[n] = 0;
    *(uint32_t *)p = (uint32_t)(n * 2);
    return w;
}

/* The path a VARIANT holds, or NULL. */
static char *PathOf(const VARIANT *v)
{
    return (v && v->vt == VT_BSTR && v->u.s) ? Utf8(v->u.s) : NULL;
}

/* The number a VARIANT holds, or dflt when it is empty. */
static int32_t NumberOf(const VARIANT *v, int32_t dflt)
{
    if (!v || v->vt == VT_EMPTY) return dflt;
    return v->vt == VT_I4 ? v->u.l : -1;
}

/* Hands out a document or workbook of owner for path (taken over), which must be readable. */
static HRESULT OpenFile(Obj *owner, char *path, void **vtbl, const GUID *iid, Obj **out)
{
    if (!path || access(path, R_OK) != 0) {
        free(path);
        return E_FAIL;
    }
    *out = NewObj(vtbl, iid, owner);
    (*out)->path = path;
    return S_OK;
}

/* ---- the conversion, handed on to LibreOffice ---- */

static int Run(char **argv)
{
    int status;
    pid_t pid = fork();
    if (pid < 0) return -1;
    if (pid == 0) {
        int null = open("/dev/null", O_WRONLY);
        if (null >= 0) { dup2(null, 1); dup2(null, 2); }
        execvp(argv[0], argv);
        _exit(127);
    }
    while (waitpid(pid, &status, 0) < 0)
        if (errno != EINTR) return -1;
    return WIFEXITED(status) ? WEXITSTATUS(status) : -1;
}

/* Converts the file at in to target with LibreOffice's filter, through a folder beside target,
 * so a save onto the file that is open works. */
static HRESULT Convert(const char *in, const char *target, const char *ext, const char *filter)
{
    const char *tmp = getenv("TMPDIR");
    char profile[4096], outdir[4096], made[4096], convert_to[256];
    const char *slash, *base, *dot;
    HRESULT hr = E_FAIL;

    if (!in || !target) return E_INVALIDARG;
    slash = strrchr(target, '/');
    base = strrchr(in, '/');
    base = base ? base + 1 : in;
    dot = strrchr(base, '.');
    snprintf(profile, sizeof profile, "-env:UserInstallation=file://%s/office-stand-in-profile-%d",
             tmp && *tmp ? tmp : "/tmp", (int)getuid());
    snprintf(outdir, sizeof outdir, "%.*s/.office-stand-in-XXXXXX", slash ? (int)(slash - target) : 1,
             slash ? target : ".");
    if (!mkdtemp(outdir)) return E_FAIL;
    snprintf(made, sizeof made, "%s/%.*s.%s", outdir, dot ? (int)(dot - base) : (int)strlen(base), base, ext);
    snprintf(convert_to, sizeof convert_to, "%s:%s", ext, filter);

    char *argv[] = {"soffice", profile, "--headless", "--norestore", "--convert-to", convert_to,
                    "--outdir", outdir, (char *)in, NULL};
    if (Run(argv) == 0 && access(made, R_OK) == 0 && rename(made, target) == 0) hr = S_OK;
    unlink(made);
    rmdir(outdir);
    return hr;
}

/* Boolean members: a get and a put for each held flag; the vtables say which member each is. */
static HRESULT GetFlag0(Obj *o, VARIANT_BOOL *out) { *out = o->flags[0]; return S_OK; }
static HRESULT PutFlag0(Obj *o, VARIANT_BOOL v) { o->flags[0] = v; return S_OK; }
static HRESULT GetFlag1(Obj *o, VARIANT_BOOL *out) { *out = o->flags[1]; return S_OK; }
static HRESULT PutFlag1(Obj *o, VARIANT_BOOL v) { o->flags[1] = v; return S_OK; }
static HRESULT GetFlag2(Obj *o, VARIANT_BOOL *out) { *out = o->flags[2]; return S_OK; }
static HRESULT PutFlag2(Obj *o, VARIANT_BOOL v) { o->flags[2] = v; return S_OK; }
static HRESULT GetFlag3(Obj *o, VARIANT_BOOL *out) { *out = o->flags[3]; return S_OK; }
static HRESULT PutFlag3(Obj *o, VARIANT_BOOL v) { o->flags[3] = v; return S_OK; }
#define FLAG(i) (void *)GetFlag##i, (void *)PutFlag##i

/* ---- Word ---- */

static HRESULT Doc_get_Name(Obj *o, BSTR *out)
{
    const char *slash = strrchr(o->path, '/');
    *out = NewBstr(slash ? slash + 1 : o->path);
    return S_OK;
}

/* Nothing is ever changed in the open file, so closing has nothing to save. */
static HRESULT Doc_Close(Obj *o, VARIANT *save, VARIANT *format, VARIANT *route) { return S_OK; }

static HRESULT Range_get_NoProofing(Obj *o, int32_t *out) { *out = o->owner->noproofing; return S_OK; }
static HRESULT Range_put_NoProofing(Obj *o, int32_t v) { o->owner->noproofing = v; return S_OK; }
static void *RangeVtbl[] = {UNKNOWN_AND_DISPATCH, (void *)Range_get_NoProofing, (void *)Range_put_NoProofing};

static HRESULT Doc_Range(Obj *o, VARIANT *start, VARIANT *end, Obj **out)
{
    *out = NewObj(RangeVtbl, &IID_Range, o);
    return S_OK;
}

/* wdFormatDocumentDefault (16), or Word's default when omitted, is a .docx. */
static HRESULT Doc_SaveAs2(Obj *o, VARIANT *file, VARIANT *format, VARIANT *a3, VARIANT *a4, VARIANT *a5,
                           VARIANT *a6, VARIANT *a7, VARIANT *a8, VARIANT *a9, VARIANT *a10, VARIANT *a11,
                           VARIANT *a12, VARIANT *a13, VARIANT *a14, VARIANT *a15, VARIANT *a16, VARIANT *a17)
{
    char *target = PathOf(file);
    HRESULT hr = NumberOf(format, 16) == 16 ? Convert(o->path, target, "docx", "MS Word 2007 XML") : E_INVALIDARG;
    free(target);
    return hr;
}

static void *DocumentVtbl[] = {UNKNOWN_AND_DISPATCH, (void *)Doc_get_Name,
    FLAG(0) /* GrammarChecked */, FLAG(1) /* SpellingChecked */,
    FLAG(2) /* ShowGrammaticalErrors */, FLAG(3) /* ShowSpellingErrors */,
    (void *)Doc_Close, (void *)Doc_Range, (void *)Doc_SaveAs2};

static HRESULT Documents_Open(Obj *o, VARIANT *file, VARIANT *a2, VARIANT *a3, VARIANT *a4, VARIANT *a5,
                              VARIANT *a6, VARIANT *a7, VARIANT *a8, VARIANT *a9, VARIANT *a10, VARIANT *a11,
                              VARIANT *a12, VARIANT *a13, VARIANT *a14, VARIANT *a15, VARIANT *a16, Obj **out)
{
    return OpenFile(o, PathOf(file), DocumentVtbl, &IID_Document, out);
}
static void *DocumentsVtbl[] = {UNKNOWN_AND_DISPATCH, (void *)Documents_Open};

static void *OptionsVtbl[] = {UNKNOWN_AND_DISPATCH,
    FLAG(0) /* CheckSpellingAsYouType */, FLAG(1) /* CheckGrammarAsYouType */,
    FLAG(2) /* CheckGrammarWithSpelling */, FLAG(3) /* ContextualSpeller */};

static HRESULT Word_get_Documents(Obj *o, Obj **out) { return HandOut(o->child, out); }
static HRESULT Word_get_Options(Obj *o, Obj **out) { return HandOut(o->options, out); }
static HRESULT Word_Quit(Obj *o, VARIANT *save, VARIANT *format, VARIANT *route) { return S_OK; }
static HRESULT Word_ResetIgnoreAll(Obj *o) { return S_OK; }
static void *WordVtbl[] = {UNKNOWN_AND_DISPATCH, (void *)Word_get_Documents, (void *)Word_get_Options,
    (void *)Word_Quit, (void *)Word_ResetIgnoreAll};

/* ---- Excel ---- */

static HRESULT Workbook_Close(Obj *o, VARIANT save, VARIANT file, VARIANT route) { return S_OK; }

/* xlOpenXMLWorkbook (51) is a .xlsx. */
static HRESULT Workbook_SaveAs(Obj *o, VARIANT file, VARIANT format, VARIANT a3, VARIANT a4, VARIANT a5,
                               VARIANT a6, int32_t access_mode, VARIANT a8, VARIANT a9, VARIANT a10,
                               VARIANT a11, VARIANT a12)
{
    char *target = PathOf(&file);
    HRESULT hr = NumberOf(&format, -1) == 51 ? Convert(o->path, target, "xlsx", "Calc MS Excel 2007 XML") : E_INVALIDARG;
    free(target);
    return hr;
}
static void *WorkbookVtbl[] = {UNKNOWN_AND_DISPATCH, (void *)Workbook_Close, (void *)Workbook_SaveAs};

static HRESULT Workbooks_Open(Obj *o, BSTR file, VARIANT a2, VARIANT a3, VARIANT a4, VARIANT a5, VARIANT a6,
                              VARIANT a7, VARIANT a8, VARIANT a9, VARIANT a10, VARIANT a11, VARIANT a12,
                              VARIANT a13, VARIANT a14, VARIANT a15, Obj **out)
{
    return OpenFile(o, file ? Utf8(file) : NULL, WorkbookVtbl, &IID_Workbook, out);
}
static void *WorkbooksVtbl[] = {UNKNOWN_AND_DISPATCH, (void *)Workbooks_Open};

static HRESULT Excel_get_Workbooks(Obj *o, Obj **out) { return HandOut(o->child, out); }
static HRESULT Excel_Quit(Obj *o) { return S_OK; }
static void *ExcelVtbl[] = {UNKNOWN_AND_DISPATCH, (void *)Excel_get_Workbooks, FLAG(0) /* DisplayAlerts */,
    (void *)Excel_Quit};

/* ---- creation ---- */

HRESULT CoCreateInstance(const GUID *clsid, void *outer, uint32_t context, const GUID *iid, void **out)
{
    Obj *app;
    HRESULT hr;
    if (!memcmp(clsid, &CLSID_Word, sizeof(GUID))) {
        app = NewObj(WordVtbl, &IID_WordApplication, NULL);
        app->child = NewObj(DocumentsVtbl, &IID_Documents, NULL);
        app->options = NewObj(OptionsVtbl, &IID_Options, NULL);
        memset(app->options->flags, 0xFF, sizeof app->options->flags);  /* Word's defaults: all on */
    } else if (!memcmp(clsid, &CLSID_Excel, sizeof(GUID))) {
        app = NewObj(ExcelVtbl, &IID_ExcelApplication, NULL);
        app->child = NewObj(WorkbooksVtbl, &IID_Workbooks, NULL);
        app->flags[0] = -1;  /* Excel's default: DisplayAlerts on */
    } else {
        if (out) *out = NULL;
        return CLASS_E_CLASSNOTAVAILABLE;
    }
    hr = QueryInterface(app, iid, out);
    Release(app);
    return hr;
}
