/* kernel32.c - stand-in for the Windows DLL kernel32.dll, for running the program
 * under Mono on Linux.  It exports only the functions the program calls:
 * GetCurrentProcess, FormatMessageA, RtlMoveMemory, GetPrivateProfileStringA and
 * WritePrivateProfileStringA.
 *
 * Mono reaches it as libkernel32.so: `DllImport("kernel32")` / `Lib "kernel32"` through
 * LD_LIBRARY_PATH, `Lib "kernel32.dll"` (mapped to __Internal by /etc/mono/config)
 * through LD_PRELOAD.  Strings arrive as UTF-8; failures set errno to the Win32 error
 * code, which is what Mono's Marshal.GetLastWin32Error returns.
 *
 * Build: cc -shared -fPIC -O2 -Wall -o libkernel32.so kernel32.c
 */
#define _GNU_SOURCE
#include <fcntl.h>
#include <stdio.h>
#include <unistd.h>
#include "win32.h"

#define EXPORT __attribute__((visibility("default")))

static int fail(int code) { errno = code; return 0; }

/* ---- processes and memory ---------------------------------------------- */

/* The pseudo handle that stands for the calling process. */
EXPORT void *GetCurrentProcess(void) { return (void *)(intptr_t)-1; }

/* Length arrives as the caller's 32-bit Integer. */
EXPORT void RtlMoveMemory(void *dst, const void *src, unsigned int len)
{
    memmove(dst, src, len);
}

/* ---- FormatMessageA: system message texts ------------------------------- */

#define FORMAT_MESSAGE_IGNORE_INSERTS 0x0200
#define FORMAT_MESSAGE_FROM_SYSTEM    0x1000

/* The English Windows texts of the error codes the stand-ins return. */
static const struct { uint32_t code; const char *text; } messages[] = {
    { ERROR_SUCCESS,              "The operation completed successfully." },
    { ERROR_FILE_NOT_FOUND,       "The system cannot find the file specified." },
    { ERROR_PATH_NOT_FOUND,       "The system cannot find the path specified." },
    { ERROR_TOO_MANY_OPEN_FILES,  "The system cannot open the file." },
    { ERROR_ACCESS_DENIED,        "Access is denied." },
    { ERROR_INVALID_HANDLE,       "The handle is invalid." },
    { ERROR_NOT_ENOUGH_MEMORY,    "Not enough memory resources are available to process this command." },
    { ERROR_WRITE_PROTECT,        "The media is write protected." },
    { ERROR_GEN_FAILURE,          "A device attached to the system is not functioning." },
    { ERROR_SHARING_VIOLATION,    "The process cannot access the file because it is being used by another process." },
    { ERROR_NOT_SUPPORTED,        "The request is not supported." },
    { ERROR_INVALID_PARAMETER,    "The parameter is incorrect." },
    { ERROR_DISK_FULL,            "There is not enough space on the disk." },
    { ERROR_INSUFFICIENT_BUFFER,  "The data area passed to a system call is too small." },
    { ERROR_ALREADY_EXISTS,       "Cannot create a file when that file already exists." },
    { ERROR_FILENAME_EXCED_RANGE, "The filename or extension is too long." },
    { ERROR_BADDB,                "The configuration registry database is corrupt." },
    { ERROR_REGISTRY_IO_FAILED,   "An I/O operation initiated by the registry failed unrecoverably. "
                                  "The registry could not read in, or write out, or flush, one of the "
                                  "files that contain the system's image of the registry." },
    { ERROR_NOT_ALL_ASSIGNED,     "Not all privileges or groups referenced are assigned to the caller." },
    { ERROR_NO_SUCH_PRIVILEGE,    "A specified privilege does not exist." },
    { ERROR_PRIVILEGE_NOT_HELD,   "A required privilege is not held by the client." },
    { ERROR_RESOURCE_LANG_NOT_FOUND, "The specified resource language ID cannot be found in the image file." },
};

/* Only FORMAT_MESSAGE_FROM_SYSTEM (optionally with IGNORE_INSERTS; none of these texts
 * has inserts) into a caller's buffer; language neutral (0) or English.  Returns the
 * number of characters written without the NUL, 0 on failure. */
EXPORT uint32_t FormatMessageA(uint32_t flags, const void *source, uint32_t id,
                               uint32_t lang, char *buf, uint32_t size, void *args)
{
    size_t i, len;
    (void)source; (void)args;
    if ((flags & ~FORMAT_MESSAGE_IGNORE_INSERTS) != FORMAT_MESSAGE_FROM_SYSTEM || !buf)
        return fail(ERROR_INVALID_PARAMETER);
    if ((lang & 0x3ff) != 0 && (lang & 0x3ff) != 0x09)   /* LANG_NEUTRAL or LANG_ENGLISH */
        return fail(ERROR_RESOURCE_LANG_NOT_FOUND);
    for (i = 0; i < sizeof messages / sizeof *messages; i++)
        if (messages[i].code == id) break;
    if (i == sizeof messages / sizeof *messages)
        return fail(ERROR_MR_MID_NOT_FOUND);
    len = strlen(messages[i].text) + 2;          /* system messages end with CR LF */
    if (len + 1 > size)
        return fail(ERROR_INSUFFICIENT_BUFFER);
    snprintf(buf, size, "%s\r\n", messages[i].text);
    errno = 0;
    return (uint32_t)len;
}

/* ---- ini files ---------------------------------------------------------- */

/* Whole file into memory (NUL-terminated); returns 0 or an errno value. */
static int read_all(const char *path, char **data, size_t *len)
{
    FILE *f = fopen(path, "rb");
    size_t cap = 4096, n = 0, r;
    char *d = malloc(cap + 1);
    if (!f || !d) { int e = f ? ENOMEM : errno; if (f) fclose(f); free(d); return e; }
    while ((r = fread(d + n, 1, cap - n, f)) > 0)
        if ((n += r) == cap) {
            char *bigger = realloc(d, (cap *= 2) + 1);
            if (!bigger) { fclose(f); free(d); return ENOMEM; }
            d = bigger;
        }
    r = ferror(f) ? EIO : 0;
    fclose(f);
    if (r) { free(d); return (int)r; }
    d[n] = 0; *data = d; *len = n;
    return 0;
}

static int blank(char c) { return c == ' ' || c == '\t' || c == '\r'; }

static void trim(const char **b, const char **e)
{
    while (*b < *e && blank(**b)) (*b)++;
    while (*e > *b && blank((*e)[-1])) (*e)--;
}

static int same_name(const char *b, const char *e, const char *name)
{
    return (size_t)(e - b) == strlen(name) && strncasecmp(b, name, (size_t)(e - b)) == 0;
}

/* Where a section and a key are in the text of an ini file. */
struct ini_pos {
    const char *sec, *sec_end;   /* section header line .. start of the next header */
    const char *after_last;      /* just past the section's last non-blank line */
    const char *key, *key_end;   /* key line, without its line end */
    const char *val, *val_end;   /* value, trimmed */
};

/* Finds the first [sec] (names compare case-insensitively) and key= in it. */
static void ini_find(const char *d, size_t n, const char *sec, const char *key, struct ini_pos *r)
{
    const char *p = d, *end = d + n;
    int in = 0;
    memset(r, 0, sizeof *r);
    if (n >= 3 && memcmp(d, "\xEF\xBB\xBF", 3) == 0) p += 3;       /* UTF-8 BOM */
    for (; p < end; ) {
        const char *nl = memchr(p, '\n', (size_t)(end - p));
        const char *next = nl ? nl + 1 : end, *b = p, *e = nl ? nl : end;
        trim(&b, &e);
        if (b < e && *b == '[') {
            const char *nb = b + 1, *ne = memchr(nb, ']', (size_t)(e - nb));
            if (in) { r->sec_end = p; return; }
            if (!ne) ne = e;
            trim(&nb, &ne);
            if (!r->sec && same_name(nb, ne, sec)) { in = 1; r->sec = p; r->after_last = next; }
        } else if (in && b < e) {
            const char *kb = b, *ke = memchr(b, '=', (size_t)(e - b));
            r->after_last = next;
            if (ke && key && !r->key) {
                const char *vb = ke + 1, *ve = e;
                trim(&kb, &ke);
                trim(&vb, &ve);
                if (same_name(kb, ke, key)) {
                    r->key = p; r->key_end = nl ? nl : end;
                    if (r->key_end > p && r->key_end[-1] == '\r') r->key_end--;
                    r->val = vb; r->val_end = ve;
                }
            }
        }
        p = next;
    }
    if (in) r->sec_end = end;
}

/* Characters as the managed caller counts them (UTF-16 code units): Mono hands the
 * buffer back decoded from UTF-8, so for "Jürgen" the caller needs 6, not 7. */
static uint32_t utf16_length(const char *s)
{
    uint32_t n = 0;
    for (; *s; s++)
        n += ((*s & 0xC0) != 0x80) + ((*s & 0xF8) == 0xF0);    /* 4-byte: surrogate pair */
    return n;
}

/* Only the form with section and key given (no enumeration of sections or keys).
 * Copies the value (or the default) into out, cut to size - 1 bytes, and returns its
 * length without the NUL; both are the same as Win32's for ASCII text. */
EXPORT uint32_t GetPrivateProfileStringA(const char *sec, const char *key, const char *def,
                                         char *out, uint32_t size, const char *file)
{
    char *path, *data = NULL;
    const char *src = def ? def : "";
    size_t n = 0, len;
    int err;
    struct ini_pos r;

    if (!out || size == 0) return fail(ERROR_INVALID_PARAMETER);
    out[0] = 0;
    if (!sec || !key) return fail(ERROR_NOT_SUPPORTED);
    if (!file || !(path = unix_path(file))) return fail(ERROR_INVALID_PARAMETER);
    len = strlen(src);
    while (len > 0 && src[len - 1] == ' ') len--;         /* default: no trailing blanks */
    err = read_all(path, &data, &n);
    if (!err) {
        ini_find(data, n, sec, key, &r);
        if (r.key) {
            src = r.val;
            len = (size_t)(r.val_end - r.val);
            if (len >= 2 && (*src == '"' || *src == '\'') && src[len - 1] == *src) {
                src++; len -= 2;                            /* one pair of quotes */
            }
        }
    }
    if (len > size - 1) {                                   /* cut, not inside a UTF-8 char */
        len = size - 1;
        while (len > 0 && (src[len] & 0xC0) == 0x80) len--;
    }
    memcpy(out, src, len);
    out[len] = 0;
    free(data);
    errno = err ? win32_error(err, path) : 0;
    free(path);
    return utf16_length(out);
}

/* Key and string given: set the key (the file and the section are created as needed).
 * String NULL: delete the key.  Key NULL: delete the section. */
EXPORT int WritePrivateProfileStringA(const char *sec, const char *key, const char *val,
                                      const char *file)
{
    char *path, *data = NULL, *out, *o;
    size_t n = 0;
    struct ini_pos r;
    int err, fd, ok = 1;
    const char *cut = NULL, *resume = NULL;     /* keep data[0..cut) and data[resume..n) */
    const char *pre = "", *tail = "";

    if (!sec || !file) return fail(ERROR_INVALID_PARAMETER);
    if (!(path = unix_path(file))) return fail(ERROR_NOT_ENOUGH_MEMORY);
    err = read_all(path, &data, &n);
    if (err == ENOENT && key && val) { err = 0; data = calloc(1, 1); n = 0; }
    if (err || !data) {
        err = win32_error(err ? err : ENOMEM, path);
        free(path);
        return fail(err);
    }
    ini_find(data, n, sec, key, &r);
    if (key && val && r.key) {                         /* replace the key's line */
        cut = r.key; resume = r.key_end;
    } else if (key && val && r.sec) {                  /* append to its section */
        cut = resume = r.after_last;
        if (cut == data + n && n && data[n - 1] != '\n') pre = "\r\n";
        tail = "\r\n";
    } else if (key && val) {                           /* new section at the end */
        cut = resume = data + n;
        pre = n && data[n - 1] != '\n' ? "\r\n" : "";
    } else if (key && r.key) {                         /* delete the key */
        cut = r.key; resume = r.key_end;
        while (resume < data + n && *resume != '\n') resume++;
        if (resume < data + n) resume++;
    } else if (!key && r.sec) {                        /* delete the section */
        cut = r.sec; resume = r.sec_end;
    }
    if (cut) {
        size_t size = n + strlen(sec) + (key ? strlen(key) : 0) + (val ? strlen(val) : 0) + 16;
        o = out = malloc(size);
        if (!out) { free(data); free(path); return fail(ERROR_NOT_ENOUGH_MEMORY); }
        memcpy(o, data, (size_t)(cut - data)); o += cut - data;
        o += sprintf(o, "%s", pre);
        if (key && val && !r.sec) o += sprintf(o, "[%s]\r\n%s=%s\r\n", sec, key, val);
        else if (key && val)      o += sprintf(o, "%s=%s%s", key, val, tail);
        memcpy(o, resume, (size_t)(data + n - resume)); o += data + n - resume;
        fd = open(path, O_WRONLY | O_CREAT | O_TRUNC, 0666);
        err = fd < 0 ? errno : 0;
        if (fd >= 0) {
            const char *w = out;
            while (w < o) {
                ssize_t k = write(fd, w, (size_t)(o - w));
                if (k < 0) { if (errno == EINTR) continue; err = errno; break; }
                w += k;
            }
            if (close(fd) && !err) err = errno;
        }
        if (err) ok = fail(win32_error(err, path));
        free(out);
    }
    free(data);
    free(path);
    if (ok) errno = 0;
    return ok;
}
