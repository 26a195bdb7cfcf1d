/* win32.h - shared bits of the kernel32/advapi32 stand-ins (see kernel32.c and
 * advapi32.c): the Win32 error codes they use, the errno -> Win32 error mapping
 * and the Windows path -> Linux path conversion. */
#ifndef STUB_WIN32_H
#define STUB_WIN32_H

#include <errno.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define ERROR_SUCCESS                 0
#define ERROR_FILE_NOT_FOUND          2
#define ERROR_PATH_NOT_FOUND          3
#define ERROR_TOO_MANY_OPEN_FILES     4
#define ERROR_ACCESS_DENIED           5
#define ERROR_INVALID_HANDLE          6
#define ERROR_NOT_ENOUGH_MEMORY       8
#define ERROR_WRITE_PROTECT           19
#define ERROR_GEN_FAILURE             31
#define ERROR_SHARING_VIOLATION       32
#define ERROR_NOT_SUPPORTED           50
#define ERROR_INVALID_PARAMETER       87
#define ERROR_DISK_FULL               112
#define ERROR_INSUFFICIENT_BUFFER     122
#define ERROR_ALREADY_EXISTS          183
#define ERROR_FILENAME_EXCED_RANGE    206
#define ERROR_MR_MID_NOT_FOUND        317
#define ERROR_BADDB                   1009
#define ERROR_REGISTRY_IO_FAILED      1016
#define ERROR_RESOURCE_LANG_NOT_FOUND 1815
#define ERROR_NOT_ALL_ASSIGNED        1300
#define ERROR_NO_SUCH_PRIVILEGE       1313
#define ERROR_PRIVILEGE_NOT_HELD      1314

/* Win32 error code for a failed file system call on path (err is its errno). */
static inline int win32_error(int err, const char *path)
{
    switch (err) {
    case ENOENT: {                       /* Windows tells a missing folder apart */
        const char *slash = path ? strrchr(path, '/') : NULL;
        struct stat st;
        if (slash && slash != path) {
            char *dir = strndup(path, (size_t)(slash - path));
            int missing = dir && stat(dir, &st) != 0;
            free(dir);
            if (missing) return ERROR_PATH_NOT_FOUND;
        }
        return ERROR_FILE_NOT_FOUND;
    }
    case ENOTDIR:      return ERROR_PATH_NOT_FOUND;
    case EACCES: case EPERM: case EISDIR: return ERROR_ACCESS_DENIED;
    case ENOMEM:       return ERROR_NOT_ENOUGH_MEMORY;
    case EROFS:        return ERROR_WRITE_PROTECT;
    case EBUSY: case ETXTBSY: return ERROR_SHARING_VIOLATION;
    case ENOSPC: case EDQUOT: return ERROR_DISK_FULL;
    case EEXIST:       return ERROR_ALREADY_EXISTS;
    case ENAMETOOLONG: return ERROR_FILENAME_EXCED_RANGE;
    case EMFILE: case ENFILE: return ERROR_TOO_MANY_OPEN_FILES;
    case EINVAL:       return ERROR_INVALID_PARAMETER;
    default:           return ERROR_GEN_FAILURE;
    }
}

/* Copy of a Windows path with backslashes turned into slashes (free it). */
static inline char *unix_path(const char *path)
{
    char *p = strdup(path), *c;
    for (c = p; c && *c; c++)
        if (*c == '\\') *c = '/';
    return p;
}

#endif
