/*
 * Stand-in for libplctag, the C library behind EvviRen's LibPlcTagMethods ("plctag.dll").
 * It exports the plc_tag_* functions those declarations name and plays the controller itself,
 * in memory, with no network: each controller tag's bytes are kept under the identity taken
 * from the tag's attribute string (gateway, path and name; the other attributes only shape
 * the local buffer).
 *
 * How a tag becomes known to the controller: by being written. plc_tag_write stores the
 * handle's buffer under its identity; from then on reads of that identity return those bytes.
 * A name never written is a tag the controller does not have:
 *   - plc_tag_read returns PLCTAG_ERR_NOT_FOUND (-19) and plc_tag_status reports it;
 *   - plc_tag_create without elem_size (the size must come from the controller) returns
 *     PLCTAG_ERR_NOT_FOUND when given a timeout, or a handle whose status is NOT_FOUND
 *     when the timeout is 0 (as libplctag reports a failed creation later).
 * plc_tag_create with elem_size (and elem_count, default 1) makes a local buffer of
 * elem_size * elem_count zero bytes without asking the controller, as libplctag does.
 * A bad attribute string (a part without '=', an empty value, no protocol, gateway or name,
 * a protocol other than ab_eip/ab-eip, a non-positive elem_size/elem_count) gives
 * PLCTAG_ERR_BAD_PARAM (-7). A handle that does not exist gives PLCTAG_ERR_NOT_FOUND.
 * Reads copy the stored bytes into the buffer (a buffer larger than the stored tag is zero
 * filled past its end). Values are little-endian, as on the wire. Strings use the counted
 * Logix layout: a 4-byte length, then the characters (82 at most).
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <pthread.h>

#define EXPORT __attribute__((visibility("default")))

#define PLCTAG_STATUS_OK 0
#define PLCTAG_ERR_BAD_PARAM (-7)
#define PLCTAG_ERR_NOT_FOUND (-19)
#define PLCTAG_ERR_NO_MEM (-23)
#define PLCTAG_ERR_OUT_OF_BOUNDS (-27)
#define PLCTAG_ERR_UNSUPPORTED (-35)

#define STR_COUNT_BYTES 4
#define STR_CAPACITY 82

typedef struct stored { char *id; uint8_t *data; int size; struct stored *next; } stored_t;
typedef struct tag { int handle; char *id; uint8_t *buf; int size; int status; struct tag *next; } tag_t;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static stored_t *controller = NULL;
static tag_t *tags = NULL;
static int next_handle = 1;

/* Value of one attribute in an '&'-separated string, copied into out; 0 when absent. */
static int attr(const char *s, const char *key, char *out, size_t outlen)
{
    size_t klen = strlen(key);
    const char *p = s;
    while (p && *p) {
        const char *end = strchr(p, '&');
        size_t len = end ? (size_t)(end - p) : strlen(p);
        if (len > klen && strncmp(p, key, klen) == 0 && p[klen] == '=') {
            size_t vlen = len - klen - 1;
            if (vlen >= outlen) vlen = outlen - 1;
            memcpy(out, p + klen + 1, vlen);
            out[vlen] = 0;
            return 1;
        }
        p = end ? end + 1 : NULL;
    }
    return 0;
}

/* Every part must be key=value with both sides non-empty. */
static int well_formed(const char *s)
{
    const char *p = s;
    while (p && *p) {
        const char *end = strchr(p, '&');
        size_t len = end ? (size_t)(end - p) : strlen(p);
        const char *eq = memchr(p, '=', len);
        if (!eq || eq == p || eq == p + len - 1) return 0;
        p = end ? end + 1 : NULL;
    }
    return *s != 0;
}

static int positive(const char *v)
{
    char *end;
    long n = strtol(v, &end, 10);
    return (*v && *end == 0 && n > 0 && n < 1000000) ? (int)n : -1;
}

static stored_t *find_stored(const char *id)
{
    for (stored_t *s = controller; s; s = s->next)
        if (strcmp(s->id, id) == 0) return s;
    return NULL;
}

static tag_t *find_tag(int handle)
{
    for (tag_t *t = tags; t; t = t->next)
        if (t->handle == handle) return t;
    return NULL;
}

EXPORT int plc_tag_create(const char *attrib, int timeout)
{
    char protocol[32], gateway[256], path[128] = "", name[512], v[32];
    int elem_size = 0, elem_count = 1;

    if (!attrib || !well_formed(attrib)) return PLCTAG_ERR_BAD_PARAM;
    if (!attr(attrib, "protocol", protocol, sizeof protocol) || !attr(attrib, "gateway", gateway, sizeof gateway) ||
        !attr(attrib, "name", name, sizeof name)) return PLCTAG_ERR_BAD_PARAM;
    if (strcmp(protocol, "ab_eip") != 0 && strcmp(protocol, "ab-eip") != 0) return PLCTAG_ERR_BAD_PARAM;
    attr(attrib, "path", path, sizeof path);
    if (attr(attrib, "elem_size", v, sizeof v) && (elem_size = positive(v)) < 0) return PLCTAG_ERR_BAD_PARAM;
    if (attr(attrib, "elem_count", v, sizeof v) && (elem_count = positive(v)) < 0) return PLCTAG_ERR_BAD_PARAM;

    size_t idlen = strlen(gateway) + strlen(path) + strlen(name) + 3;
    tag_t *t = calloc(1, sizeof *t);
    if (!t || !(t->id = malloc(idlen))) { free(t); return PLCTAG_ERR_NO_MEM; }
    snprintf(t->id, idlen, "%s|%s|%s", gateway, path, name);

    pthread_mutex_lock(&lock);
    if (elem_size > 0) {
        t->size = elem_size * elem_count;
    } else {
        stored_t *s = find_stored(t->id);
        if (!s && timeout > 0) {
            pthread_mutex_unlock(&lock);
            free(t->id); free(t);
            return PLCTAG_ERR_NOT_FOUND;
        }
        t->size = s ? s->size : 0;
        t->status = s ? PLCTAG_STATUS_OK : PLCTAG_ERR_NOT_FOUND;
    }
    t->buf = calloc(t->size > 0 ? t->size : 1, 1);
    t->handle = next_handle++;
    t->next = tags;
    tags = t;
    int handle = t->handle;
    pthread_mutex_unlock(&lock);
    return handle;
}

EXPORT void plc_tag_destroy(int handle)
{
    pthread_mutex_lock(&lock);
    for (tag_t **pp = &tags; *pp; pp = &(*pp)->next) {
        if ((*pp)->handle == handle) {
            tag_t *t = *pp;
            *pp = t->next;
            free(t->buf); free(t->id); free(t);
            break;
        }
    }
    pthread_mutex_unlock(&lock);
}

EXPORT int plc_tag_status(int handle)
{
    pthread_mutex_lock(&lock);
    tag_t *t = find_tag(handle);
    int rc = t ? t->status : PLCTAG_ERR_NOT_FOUND;
    pthread_mutex_unlock(&lock);
    return rc;
}

EXPORT int plc_tag_read(int handle, int timeout)
{
    (void)timeout;
    pthread_mutex_lock(&lock);
    tag_t *t = find_tag(handle);
    int rc = PLCTAG_ERR_NOT_FOUND;
    if (t) {
        stored_t *s = find_stored(t->id);
        if (s) {
            if (t->size == 0) {
                uint8_t *grown = realloc(t->buf, s->size > 0 ? s->size : 1);
                if (grown) { t->buf = grown; t->size = s->size; }
            }
            memset(t->buf, 0, t->size);
            memcpy(t->buf, s->data, s->size < t->size ? s->size : t->size);
            rc = PLCTAG_STATUS_OK;
        }
        t->status = rc;
    }
    pthread_mutex_unlock(&lock);
    return rc;
}

EXPORT int plc_tag_write(int handle, int timeout)
{
    (void)timeout;
    pthread_mutex_lock(&lock);
    tag_t *t = find_tag(handle);
    int rc = PLCTAG_ERR_NOT_FOUND;
    if (t) {
        stored_t *s = find_stored(t->id);
        if (!s && (s = calloc(1, sizeof *s)) != NULL) {
            s->id = strdup(t->id);
            s->next = controller;
            controller = s;
        }
        uint8_t *data = s ? malloc(t->size > 0 ? t->size : 1) : NULL;
        if (data) {
            memcpy(data, t->buf, t->size);
            free(s->data);
            s->data = data;
            s->size = t->size;
            rc = PLCTAG_STATUS_OK;
        } else {
            rc = PLCTAG_ERR_NO_MEM;
        }
        t->status = rc;
    }
    pthread_mutex_unlock(&lock);
    return rc;
}

EXPORT int plc_tag_get_size(int handle)
{
    pthread_mutex_lock(&lock);
    tag_t *t = find_tag(handle);
    int rc = t ? t->size : PLCTAG_ERR_NOT_FOUND;
    pthread_mutex_unlock(&lock);
    return rc;
}

EXPORT int plc_tag_set_size(int handle, int new_size)
{
    if (new_size < 0) return PLCTAG_ERR_BAD_PARAM;
    pthread_mutex_lock(&lock);
    tag_t *t = find_tag(handle);
    int rc = PLCTAG_ERR_NOT_FOUND;
    if (t) {
        uint8_t *grown = realloc(t->buf, new_size > 0 ? new_size : 1);
        if (grown) {
            if (new_size > t->size) memset(grown + t->size, 0, new_size - t->size);
            t->buf = grown;
            t->size = new_size;
            rc = PLCTAG_STATUS_OK;
        } else {
            rc = PLCTAG_ERR_NO_MEM;
        }
    }
    pthread_mutex_unlock(&lock);
    return rc;
}

/* Copies n bytes between a tag buffer and out/in; records OUT_OF_BOUNDS on a bad offset. */
static int access_bytes(int handle, int offset, void *bytes, int n, int writing)
{
    pthread_mutex_lock(&lock);
    tag_t *t = find_tag(handle);
    int rc = PLCTAG_ERR_NOT_FOUND;
    if (t) {
        if (offset < 0 || offset + n > t->size) {
            rc = PLCTAG_ERR_OUT_OF_BOUNDS;
        } else {
            if (writing) memcpy(t->buf + offset, bytes, n); else memcpy(bytes, t->buf + offset, n);
            rc = PLCTAG_STATUS_OK;
        }
        t->status = rc;
    }
    pthread_mutex_unlock(&lock);
    return rc;
}

#define GETSET(NAME, TYPE)                                                          \
    EXPORT TYPE plc_tag_get_##NAME(int handle, int offset)                          \
    {                                                                               \
        TYPE v = 0;                                                                 \
        if (access_bytes(handle, offset, &v, sizeof v, 0) != PLCTAG_STATUS_OK) v = 0; \
        return v;                                                                   \
    }                                                                               \
    EXPORT int plc_tag_set_##NAME(int handle, int offset, TYPE value)               \
    {                                                                               \
        return access_bytes(handle, offset, &value, sizeof value, 1);               \
    }

GETSET(int8, int8_t)
GETSET(uint8, uint8_t)
GETSET(int16, int16_t)
GETSET(uint16, uint16_t)
GETSET(int32, int32_t)
GETSET(uint32, uint32_t)
GETSET(int64, int64_t)
GETSET(uint64, uint64_t)
GETSET(float32, float)
GETSET(float64, double)

EXPORT int plc_tag_set_bit(int handle, int bit, int value)
{
    uint8_t b;
    if (bit < 0) return PLCTAG_ERR_OUT_OF_BOUNDS;
    int rc = access_bytes(handle, bit / 8, &b, 1, 0);
    if (rc != PLCTAG_STATUS_OK) return rc;
    b = value ? (uint8_t)(b | (1u << (bit % 8))) : (uint8_t)(b & ~(1u << (bit % 8)));
    return access_bytes(handle, bit / 8, &b, 1, 1);
}

EXPORT int plc_tag_get_int_attribute(int handle, const char *name, int default_value)
{
    if (name && strcmp(name, "size") == 0) {
        int size = plc_tag_get_size(handle);
        return size >= 0 ? size : default_value;
    }
    return default_value;
}

EXPORT int plc_tag_set_int_attribute(int handle, const char *name, int value)
{
    (void)handle; (void)name; (void)value;
    return PLCTAG_ERR_UNSUPPORTED;
}

EXPORT int plc_tag_get_string_length(int handle, int offset)
{
    int32_t len = 0;
    int rc = access_bytes(handle, offset, &len, STR_COUNT_BYTES, 0);
    if (rc != PLCTAG_STATUS_OK) return rc;
    return len < 0 || len > STR_CAPACITY ? PLCTAG_ERR_OUT_OF_BOUNDS : len;
}

EXPORT int plc_tag_get_string_capacity(int handle, int offset)
{
    (void)handle; (void)offset;
    return STR_CAPACITY;
}

EXPORT int plc_tag_get_string(int handle, int offset, char *buf, int buf_len)
{
    int len = plc_tag_get_string_length(handle, offset);
    if (len < 0) return len;
    if (!buf || buf_len <= len) return PLCTAG_ERR_BAD_PARAM;
    int rc = access_bytes(handle, offset + STR_COUNT_BYTES, buf, len, 0);
    buf[rc == PLCTAG_STATUS_OK ? len : 0] = 0;
    return rc;
}

EXPORT int plc_tag_set_string(int handle, int offset, const char *value)
{
    if (!value) return PLCTAG_ERR_BAD_PARAM;
    int32_t len = (int32_t)strlen(value);
    if (len > STR_CAPACITY) return PLCTAG_ERR_OUT_OF_BOUNDS;
    int rc = access_bytes(handle, offset, &len, STR_COUNT_BYTES, 1);
    return rc != PLCTAG_STATUS_OK ? rc : access_bytes(handle, offset + STR_COUNT_BYTES, (void *)value, len, 1);
}
