/* advapi32.c - stand-in for the Windows DLL advapi32.dll, for running the program
 * under Mono on Linux.  It exports only the functions the program calls:
 * OpenProcessToken, LookupPrivilegeValueA, AdjustTokenPrivileges, RegLoadKeyA and
 * RegUnLoadKeyA.
 *
 * Mono reaches it as libadvapi32.so (`DllImport("advapi32")`) through LD_LIBRARY_PATH.
 * Strings arrive as UTF-8; failures set errno to the Win32 error code, which is what
 * Mono's Marshal.GetLastWin32Error returns.
 *
 * Privileges: the token holds SeBackupPrivilege and SeRestorePrivilege when the
 * process runs with effective uid 0, none otherwise; whether they are enabled is kept
 * here, for the whole process.
 *
 * Hives: RegLoadKeyA(HKEY_USERS, sid, file) mounts a hive file as HKEY_USERS\<sid> of
 * Mono's registry store, the folder $MONO_REGISTRY_PATH/Users/<sid in lower case>
 * (default store /etc/mono/registry).  A hive file is a tar archive of that folder's
 * contents (values.xml files and key subfolders); an empty tar is an empty hive.  The
 * folder gets a marker file, HIVE_MARK, that holds the hive file's path, so that
 * RegUnLoadKeyA, from this or another process, can write the tree back into that
 * file (atomically, by rename) and then remove the folder.
 *
 * Build: cc -shared -fPIC -O2 -Wall -o libadvapi32.so advapi32.c
 */
#define _GNU_SOURCE
#include <dirent.h>
#include <fcntl.h>
#include <ftw.h>
#include <limits.h>
#include <stddef.h>
#include <spawn.h>
#include <stdio.h>
#include <strings.h>
#include <sys/wait.h>
#include <unistd.h>
#include "win32.h"

#define EXPORT __attribute__((visibility("default")))

static int fail(int code) { errno = code; return 0; }

/* ---- tokens and privileges --------------------------------------------- */

typedef struct { uint32_t LowPart; int32_t HighPart; } LUID;
typedef struct { LUID Luid; uint32_t Attributes; } LUID_AND_ATTRIBUTES;
typedef struct { uint32_t PrivilegeCount; LUID_AND_ATTRIBUTES Privileges[1]; } TOKEN_PRIVILEGES;

#define TOKEN_QUERY             0x0008
#define TOKEN_ADJUST_PRIVILEGES 0x0020
#define TOKEN_ALL_ACCESS        0xF01FF
#define TOKEN_READ              0x20008
#define TOKEN_WRITE             0x200E0
#define GENERIC_ALL             0x10000000
#define GENERIC_WRITE           0x40000000
#define GENERIC_READ            0x80000000
#define MAXIMUM_ALLOWED         0x02000000
#define SE_PRIVILEGE_ENABLED    0x00000002

/* The privileges this token can hold, with Windows' LUIDs, and their state. */
static const struct { const char *name; uint32_t luid; } privileges[] = {
    { "SeBackupPrivilege", 17 }, { "SeRestorePrivilege", 18 },
};
#define NPRIV (sizeof privileges / sizeof *privileges)
static int enabled[NPRIV];

static int privileges_held(void) { return geteuid() == 0; }

/* Token handles: small numbers like Windows handles, each with its access mask. */
#define MAX_TOKENS 16
#define TOKEN_HANDLE(i) ((void *)(intptr_t)(0x7000 + 4 * (i)))
static struct { int used; uint32_t access; } tokens[MAX_TOKENS];

static int token_access(void *handle, uint32_t *access)
{
    intptr_t i = ((intptr_t)handle - 0x7000) / 4;
    if (i < 0 || i >= MAX_TOKENS || handle != TOKEN_HANDLE(i) || !tokens[i].used) return 0;
    *access = tokens[i].access;
    return 1;
}

/* ProcessHandle: GetCurrentProcess()'s pseudo handle (-1), or this process's pid. */
EXPORT int OpenProcessToken(void *process, uint32_t access, void **token)
{
    int i;
    if ((intptr_t)process != -1 && (intptr_t)process != (intptr_t)getpid())
        return fail(ERROR_INVALID_HANDLE);
    if (!token) return fail(ERROR_INVALID_PARAMETER);
    if (access & (GENERIC_ALL | MAXIMUM_ALLOWED)) access |= TOKEN_ALL_ACCESS;
    if (access & GENERIC_READ) access |= TOKEN_READ;
    if (access & GENERIC_WRITE) access |= TOKEN_WRITE;
    /* There is no CloseHandle: a token with the same rights is handed out again. */
    for (i = 0; i < MAX_TOKENS && tokens[i].used && tokens[i].access != access; i++) ;
    if (i == MAX_TOKENS) return fail(ERROR_TOO_MANY_OPEN_FILES);
    tokens[i].used = 1;
    tokens[i].access = access;
    *token = TOKEN_HANDLE(i);
    errno = 0;
    return 1;
}

/* Local system only (lpSystemName NULL or empty); names compare case-insensitively. */
EXPORT int LookupPrivilegeValueA(const char *system, const char *name, LUID *luid)
{
    size_t i;
    if (system && *system) return fail(ERROR_NOT_SUPPORTED);
    if (!name || !luid) return fail(ERROR_INVALID_PARAMETER);
    for (i = 0; i < NPRIV; i++)
        if (strcasecmp(name, privileges[i].name) == 0) {
            luid->LowPart = privileges[i].luid;
            luid->HighPart = 0;
            errno = 0;
            return 1;
        }
    return fail(ERROR_NO_SUCH_PRIVILEGE);
}

/* As Windows: privileges the token does not hold stay as they are, and the call still
 * succeeds with last error ERROR_NOT_ALL_ASSIGNED.  PreviousState receives the old state
 * of the privileges that changed. */
EXPORT int AdjustTokenPrivileges(void *token, int disable_all, const TOKEN_PRIVILEGES *state,
                                 uint32_t buflen, TOKEN_PRIVILEGES *previous, uint32_t *retlen)
{
    uint32_t access, i, k, changed = 0, need;
    int want[NPRIV], not_all = 0;

    if (!token_access(token, &access)) return fail(ERROR_INVALID_HANDLE);
    if (!(access & TOKEN_ADJUST_PRIVILEGES) || (previous && !(access & TOKEN_QUERY)))
        return fail(ERROR_ACCESS_DENIED);
    if (!disable_all && !state) return fail(ERROR_INVALID_PARAMETER);
    for (k = 0; k < NPRIV; k++)
        want[k] = disable_all ? 0 : enabled[k];
    for (i = 0; !disable_all && i < state->PrivilegeCount; i++) {
        const LUID_AND_ATTRIBUTES *p = &state->Privileges[i];
        for (k = 0; k < NPRIV && !(p->Luid.HighPart == 0 && p->Luid.LowPart == privileges[k].luid); k++) ;
        if (k == NPRIV || !privileges_held()) { not_all = 1; continue; }
        want[k] = (p->Attributes & SE_PRIVILEGE_ENABLED) != 0;
    }
    for (k = 0; k < NPRIV; k++)
        changed += want[k] != enabled[k];
    if (previous) {
        need = (uint32_t)(offsetof(TOKEN_PRIVILEGES, Privileges) + changed * sizeof(LUID_AND_ATTRIBUTES));
        if (retlen) *retlen = need;
        if (buflen < need) return fail(ERROR_INSUFFICIENT_BUFFER);
        previous->PrivilegeCount = 0;
        for (k = 0; k < NPRIV; k++)
            if (want[k] != enabled[k]) {
                LUID_AND_ATTRIBUTES *p = &previous->Privileges[previous->PrivilegeCount++];
                p->Luid.LowPart = privileges[k].luid;
                p->Luid.HighPart = 0;
                p->Attributes = enabled[k] ? SE_PRIVILEGE_ENABLED : 0;
            }
    }
    memcpy(enabled, want, sizeof enabled);
    errno = not_all ? ERROR_NOT_ALL_ASSIGNED : 0;
    return 1;
}

/* ---- hives -------------------------------------------------------------- */

#define HKEY_USERS 0x80000003u
#define HIVE_MARK  ".hive-file"     /* a file, not a folder: Mono does not see it as a key */
#define TAR        "/bin/tar"

/* hKey arrives as the caller's 32-bit UInteger (Windows' HKEY sign-extends it). */
static int is_hkey_users(uintptr_t hkey) { return (uint32_t)hkey == HKEY_USERS; }

static int both_enabled(void) { return enabled[0] && enabled[1]; }

/* <store>/Users, or <store>/Users/<sid in lower case> when sid is given. */
static int users_dir(const char *sid, char *out)
{
    const char *store = getenv("MONO_REGISTRY_PATH");
    int n;
    char *c;
    if (!store || !*store) store = "/etc/mono/registry";
    n = sid ? snprintf(out, PATH_MAX, "%s/Users/%s", store, sid)
            : snprintf(out, PATH_MAX, "%s/Users", store);
    if (n < 0 || n >= PATH_MAX) return ERROR_FILENAME_EXCED_RANGE;
    for (c = out + n - (sid ? strlen(sid) : 0); *c; c++)
        if (*c >= 'A' && *c <= 'Z') *c += 'a' - 'A';
    return 0;
}

/* A hive is mounted directly under HKEY_USERS: one key name, no path. */
static int key_dir(const char *sid, char *dir)
{
    if (!sid || !*sid || strchr(sid, '\\') || strchr(sid, '/') ||
        strcmp(sid, ".") == 0 || strcmp(sid, "..") == 0 || strlen(sid) > 255)
        return ERROR_INVALID_PARAMETER;
    return users_dir(sid, dir);
}

/* The hive file a mounted key folder came from; 0 or an errno value. */
static int read_mark(const char *dir, char *hive)
{
    char mark[PATH_MAX];
    ssize_t n;
    int fd;
    if (snprintf(mark, sizeof mark, "%s/" HIVE_MARK, dir) >= (int)sizeof mark) return ENAMETOOLONG;
    if ((fd = open(mark, O_RDONLY)) < 0) return errno;
    n = read(fd, hive, PATH_MAX - 1);
    close(fd);
    if (n <= 0) return n < 0 ? errno : EINVAL;
    hive[n] = 0;
    return 0;
}

/* Is this hive file mounted already (under any key)? */
static int hive_in_use(const char *hive)
{
    char users[PATH_MAX], dir[PATH_MAX], other[PATH_MAX];
    struct dirent *e;
    DIR *d;
    int used = 0;
    if (users_dir(NULL, users) || !(d = opendir(users))) return 0;
    while (!used && (e = readdir(d)))
        used = e->d_name[0] != '.' &&
               snprintf(dir, sizeof dir, "%s/%s", users, e->d_name) < (int)sizeof dir &&
               read_mark(dir, other) == 0 && strcmp(other, hive) == 0;
    closedir(d);
    return used;
}

static int run_tar(char *const argv[])
{
    extern char **environ;
    posix_spawn_file_actions_t fa;
    pid_t pid;
    int st, err;
    posix_spawn_file_actions_init(&fa);
    posix_spawn_file_actions_addopen(&fa, 0, "/dev/null", O_RDONLY, 0);
    err = posix_spawn(&pid, TAR, &fa, NULL, argv, environ);
    posix_spawn_file_actions_destroy(&fa);
    if (err) return -1;
    while (waitpid(pid, &st, 0) < 0)
        if (errno != EINTR) return -1;
    return WIFEXITED(st) && WEXITSTATUS(st) == 0 ? 0 : -1;
}

static int remove_entry(const char *path, const struct stat *st, int flag, struct FTW *ftw)
{
    (void)st; (void)flag; (void)ftw;
    return remove(path);
}

static int remove_tree(const char *dir)
{
    return nftw(dir, remove_entry, 16, FTW_DEPTH | FTW_PHYS) ? errno : 0;
}

static int hive_load(uintptr_t hkey, const char *sid, const char *file)
{
    char dir[PATH_MAX], users[PATH_MAX], hive[PATH_MAX], mark[PATH_MAX], *path;
    int rc, fd, err;

    if (!is_hkey_users(hkey)) return ERROR_INVALID_HANDLE;
    if (!file || !*file) return ERROR_INVALID_PARAMETER;
    if ((rc = key_dir(sid, dir)) || (rc = users_dir(NULL, users))) return rc;
    if (!both_enabled()) return ERROR_PRIVILEGE_NOT_HELD;
    if (!(path = unix_path(file))) return ERROR_NOT_ENOUGH_MEMORY;
    fd = realpath(path, hive) ? open(hive, O_RDWR) : -1;     /* Windows opens it read/write */
    rc = fd < 0 ? win32_error(errno, path) : 0;
    free(path);
    if (fd >= 0) close(fd);
    if (rc) return rc;
    if (read_mark(dir, mark) == 0 || hive_in_use(hive)) return ERROR_SHARING_VIOLATION;

    for (char *s = users + 1; (s = strchr(s, '/')); *s++ = '/') {       /* mkdir -p */
        *s = 0;
        if (mkdir(users, 0777) && errno != EEXIST) return win32_error(errno, users);
    }
    if (mkdir(users, 0777) && errno != EEXIST) return win32_error(errno, users);
    if (mkdir(dir, 0777)) return win32_error(errno, dir);   /* a key of that name exists */

    {
        char *argv[] = { "tar", "-xf", hive, "-C", dir, "--no-same-owner", NULL };
        if (run_tar(argv)) { remove_tree(dir); return ERROR_BADDB; }
    }
    fd = snprintf(mark, sizeof mark, "%s/" HIVE_MARK, dir) < (int)sizeof mark
         ? open(mark, O_WRONLY | O_CREAT | O_TRUNC, 0644) : (errno = ENAMETOOLONG, -1);
    err = fd < 0 ? errno : write(fd, hive, strlen(hive)) == (ssize_t)strlen(hive) ? 0 : EIO;
    if (fd >= 0 && close(fd) && !err) err = errno;
    if (err) { remove_tree(dir); return win32_error(err, mark); }
    return 0;
}

static int hive_unload(uintptr_t hkey, const char *sid)
{
    char dir[PATH_MAX], hive[PATH_MAX], tmp[PATH_MAX + 8];
    char *argv[] = { "tar", "-cf", tmp, "-C", dir, "--anchored", "--exclude=./" HIVE_MARK, ".", NULL };
    int rc, fd, err;
    struct stat st;

    if (!is_hkey_users(hkey)) return ERROR_INVALID_HANDLE;
    if ((rc = key_dir(sid, dir))) return rc;
    if (!both_enabled()) return ERROR_PRIVILEGE_NOT_HELD;
    if (stat(dir, &st)) return errno == ENOENT ? ERROR_FILE_NOT_FOUND : win32_error(errno, dir);
    if ((err = read_mark(dir, hive)))            /* a key, but not a mounted hive */
        return err == ENOENT ? ERROR_INVALID_PARAMETER : win32_error(err, dir);

    /* tar the folder, less the marker, into a temporary file beside the hive, then
     * put it in the hive's place and drop the folder */
    snprintf(tmp, sizeof tmp, "%s.XXXXXX", hive);
    if ((fd = mkstemp(tmp)) < 0) return win32_error(errno, tmp);
    if (stat(hive, &st) == 0) {                  /* keep the hive file's owner and mode */
        if (fchown(fd, st.st_uid, st.st_gid)) { /* only root can; keep going */ }
        fchmod(fd, st.st_mode & 07777);
    }
    close(fd);
    if (run_tar(argv)) rc = ERROR_REGISTRY_IO_FAILED;
    else if (rename(tmp, hive)) rc = win32_error(errno, hive);
    if (rc) { unlink(tmp); return rc; }
    return (err = remove_tree(dir)) ? win32_error(err, dir) : 0;
}

/* Both return the Win32 error code (0 = success), and set errno to it as well. */
EXPORT int32_t RegLoadKeyA(uintptr_t hkey, const char *sid, const char *file)
{
    return errno = hive_load(hkey, sid, file);
}

EXPORT int32_t RegUnLoadKeyA(uintptr_t hkey, const char *sid)
{
    return errno = hive_unload(hkey, sid);
}
