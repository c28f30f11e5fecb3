/* Stand-in for an installed IFilter: a filter library for plain UTF-8 text files (.txt), with
 * DllGetClassObject, a class factory and one filter object that answers IFilter and IPersistFile.
 * GetText writes one byte per character (Latin-1, '?' above U+00FF), as Mono hands the buffer
 * over. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef int32_t HRESULT;
typedef struct { uint32_t a; uint16_t b, c; uint8_t d[8]; } GUID;
typedef HRESULT (*Method)();

#define S_OK 0
#define E_NOINTERFACE ((HRESULT)0x80004002)
#define E_NOTIMPL ((HRESULT)0x80004001)
#define E_FAIL ((HRESULT)0x80004005)
#define FILTER_E_END_OF_CHUNKS ((HRESULT)0x80041700)
#define FILTER_E_NO_MORE_TEXT ((HRESULT)0x80041701)
#define FILTER_E_NO_VALUES ((HRESULT)0x80041702)
#define FILTER_S_LAST_TEXT ((HRESULT)0x41709)

static const GUID IID_IUnknown = {0x00000000, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_IClassFactory = {0x00000001, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_IPersistFile = {0x0000010B, 0, 0, {0xC0, 0, 0, 0, 0, 0, 0, 0x46}};
static const GUID IID_IFilter = {0x89BCB740, 0x6119, 0x101A, {0xBC, 0xB7, 0x00, 0xDD, 0x01, 0x06, 0x55, 0xAF}};

/* The filter: its IFilter face first, its IPersistFile face second. */
typedef struct {
    Method *filter;
    Method *persist;
    int refs;
    int chunk;
    unsigned char *text;
    size_t length, position;
} Filter;

#define FROM_PERSIST(p) ((Filter *)((char *)(p) - sizeof(Method *)))

static HRESULT filter_query(Filter *self, const GUID *iid, void **out) {
    if (!memcmp(iid, &IID_IUnknown, sizeof(GUID)) || !memcmp(iid, &IID_IFilter, sizeof(GUID)))
        *out = &self->filter;
    else if (!memcmp(iid, &IID_IPersistFile, sizeof(GUID)))
        *out = &self->persist;
    else {
        *out = NULL;
        return E_NOINTERFACE;
    }
    self->refs++;
    return S_OK;
}

static uint32_t filter_addref(Filter *self) { return ++self->refs; }

static uint32_t filter_release(Filter *self) {
    if (--self->refs > 0) return self->refs;
    free(self->text);
    free(self);
    return 0;
}

static HRESULT filter_init(Filter *self, uint32_t flags, uint32_t count, void *attributes, uint32_t *out) {
    *out = 0;
    self->chunk = 0;
    self->position = 0;
    return self->text ? S_OK : E_FAIL;
}

/* One text chunk, then the end of chunks on every later call. */
static HRESULT filter_getchunk(Filter *self, int32_t *stat) {
    if (self->chunk++ > 0) return FILTER_E_END_OF_CHUNKS;
    memset(stat, 0, 64);
    stat[0] = 1; /* idChunk */
    stat[2] = 1; /* flags: CHUNK_TEXT */
    return S_OK;
}

/* Decodes the UTF-8 text from the current position into Latin-1 bytes. */
static HRESULT filter_gettext(Filter *self, uint32_t *count, unsigned char *buffer) {
    uint32_t written = 0;
    if (self->position >= self->length) {
        *count = 0;
        return FILTER_E_NO_MORE_TEXT;
    }
    while (written < *count && self->position < self->length) {
        unsigned char c = self->text[self->position];
        int extra = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        uint32_t code = extra ? c & (0x3F >> extra) : c;
        size_t i;
        for (i = 1; i <= (size_t)extra && self->position + i < self->length; i++)
            code = (code << 6) | (self->text[self->position + i] & 0x3F);
        self->position += extra + 1;
        buffer[written++] = code > 0xFF ? '?' : (unsigned char)code;
    }
    *count = written;
    return self->position >= self->length ? FILTER_S_LAST_TEXT : S_OK;
}

static HRESULT filter_getvalue(Filter *self, void **value) { return FILTER_E_NO_VALUES; }

static HRESULT filter_bindregion(Filter *self, void *region, const GUID *iid, void **out) { return E_NOTIMPL; }

static HRESULT persist_query(void *p, const GUID *iid, void **out) { return filter_query(FROM_PERSIST(p), iid, out); }
static uint32_t persist_addref(void *p) { return filter_addref(FROM_PERSIST(p)); }
static uint32_t persist_release(void *p) { return filter_release(FROM_PERSIST(p)); }
static HRESULT persist_getclassid(void *p, GUID *clsid) { return E_NOTIMPL; }
static HRESULT persist_isdirty(void *p) { return 1; }

/* Reads the whole file; the name arrives as UTF-16 and is opened as UTF-8. */
static HRESULT persist_load(void *p, const uint16_t *name, uint32_t mode) {
    Filter *self = FROM_PERSIST(p);
    char path[4096];
    size_t n = 0;
    FILE *file;
    long size;
    for (; *name && n < sizeof(path) - 4; name++) {
        uint32_t c = *name;
        if (c >= 0xD800 && c < 0xDC00 && name[1]) c = 0x10000 + ((c - 0xD800) << 10) + (*++name - 0xDC00);
        if (c < 0x80) path[n++] = c;
        else if (c < 0x800) path[n++] = 0xC0 | c >> 6, path[n++] = 0x80 | (c & 0x3F);
        else if (c < 0x10000) path[n++] = 0xE0 | c >> 12, path[n++] = 0x80 | ((c >> 6) & 0x3F), path[n++] = 0x80 | (c & 0x3F);
        else path[n++] = 0xF0 | c >> 18, path[n++] = 0x80 | ((c >> 12) & 0x3F), path[n++] = 0x80 | ((c >> 6) & 0x3F), path[n++] = 0x80 | (c & 0x3F);
    }
    path[n] = 0;
    file = fopen(path, "rb");
    if (!file) return E_FAIL;
    fseek(file, 0, SEEK_END);
    size = ftell(file);
    fseek(file, 0, SEEK_SET);
    free(self->text);
    self->text = malloc(size + 1);
    self->length = fread(self->text, 1, size, file);
    fclose(file);
    return S_OK;
}

static HRESULT persist_save(void *p, const uint16_t *name, int remember) { return E_NOTIMPL; }
static HRESULT persist_savecompleted(void *p, const uint16_t *name) { return E_NOTIMPL; }
static HRESULT persist_getcurfile(void *p, uint16_t **name) { return E_NOTIMPL; }

static Method filter_vtable[] = {(Method)filter_query, (Method)filter_addref, (Method)filter_release,
                                 (Method)filter_init, (Method)filter_getchunk, (Method)filter_gettext,
                                 (Method)filter_getvalue, (Method)filter_bindregion};
static Method persist_vtable[] = {(Method)persist_query, (Method)persist_addref, (Method)persist_release,
                                  (Method)persist_getclassid, (Method)persist_isdirty, (Method)persist_load,
                                  (Method)persist_save, (Method)persist_savecompleted, (Method)persist_getcurfile};

/* The class factory: a static object, its counts kept for form only. */
typedef struct { Method *vtable; } Factory;

static HRESULT factory_query(Factory *self, const GUID *iid, void **out) {
    if (memcmp(iid, &IID_IUnknown, sizeof(GUID)) && memcmp(iid, &IID_IClassFactory, sizeof(GUID))) {
        *out = NULL;
        return E_NOINTERFACE;
    }
    *out = self;
    return S_OK;
}

static uint32_t factory_addref(Factory *self) { return 2; }
static uint32_t factory_release(Factory *self) { return 1; }

static HRESULT factory_createinstance(Factory *self, void *outer, const GUID *iid, void **out) {
    Filter *filter = calloc(1, sizeof(Filter));
    HRESULT hr;
    filter->filter = filter_vtable;
    filter->persist = persist_vtable;
    hr = filter_query(filter, iid, out);
    if (hr != S_OK) free(filter);
    return hr;
}

static HRESULT factory_lockserver(Factory *self, int lock) { return S_OK; }

static Method factory_vtable[] = {(Method)factory_query, (Method)factory_addref, (Method)factory_release,
                                  (Method)factory_createinstance, (Method)factory_lockserver};
static Factory factory = {factory_vtable};

HRESULT DllGetClassObject(const GUID *clsid, const GUID *iid, void **out) { return factory_query(&factory, iid, out); }
