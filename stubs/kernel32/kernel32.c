/*
 * Stand-in for the two functions of the Windows kernel32.dll that CopyFiles calls, which this
 * system does not have: CopyFileExW (Copier.copyFile) and AllocConsole (Program.DieSyntax).
 * Built by src/CopyFiles/CopyFiles.csproj into libkernel32.so beside the program; Mono finds it
 * through the dllmap in CopyFiles.exe.config. Failures leave a Win32 error code in errno, which
 * Mono hands to Marshal.GetLastWin32Error.
 */
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <sys/stat.h>
#include <unistd.h>

#define COPY_FILE_FAIL_IF_EXISTS 0x1
#define PROGRESS_CONTINUE 0
#define PROGRESS_CANCEL 1
#define PROGRESS_STOP 2
#define PROGRESS_QUIET 3
#define CALLBACK_CHUNK_FINISHED 0
#define CALLBACK_STREAM_SWITCH 1

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_PATH_NOT_FOUND 3
#define ERROR_ACCESS_DENIED 5
#define ERROR_WRITE_FAULT 29
#define ERROR_DISK_FULL 112
#define ERROR_FILE_EXISTS 80
#define ERROR_REQUEST_ABORTED 1235

typedef uint32_t (*progress_routine)(int64_t total_size, int64_t total_transferred, int64_t stream_size,
                                     int64_t stream_transferred, uint32_t stream_number, uint32_t reason,
                                     void *source_handle, void *target_handle, void *data);

/* UTF-16 to UTF-8, with '\' taken as a folder separator. */
static char *to_path(const uint16_t *name)
{
    size_t length = 0;
    while (name[length])
        length++;
    char *path = malloc(length * 3 + 1), *out = path;
    for (size_t i = 0; i < length; i++) {
        uint32_t c = name[i];
        if (c >= 0xD800 && c < 0xDC00 && name[i + 1] >= 0xDC00 && name[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (name[++i] - 0xDC00);
        if (c == '\\')
            c = '/';
        if (c < 0x80) {
            *out++ = c;
        } else if (c < 0x800) {
            *out++ = 0xC0 | c >> 6;
            *out++ = 0x80 | (c & 0x3F);
        } else if (c < 0x10000) {
            *out++ = 0xE0 | c >> 12;
            *out++ = 0x80 | (c >> 6 & 0x3F);
            *out++ = 0x80 | (c & 0x3F);
        } else {
            *out++ = 0xF0 | c >> 18;
            *out++ = 0x80 | (c >> 12 & 0x3F);
            *out++ = 0x80 | (c >> 6 & 0x3F);
            *out++ = 0x80 | (c & 0x3F);
        }
    }
    *out = 0;
    return path;
}

static int win32_error(int error)
{
    switch (error) {
    case ENOENT: return ERROR_FILE_NOT_FOUND;
    case ENOTDIR: return ERROR_PATH_NOT_FOUND;
    case EACCES: case EPERM: case EROFS: case EISDIR: return ERROR_ACCESS_DENIED;
    case EEXIST: return ERROR_FILE_EXISTS;
    case ENOSPC: return ERROR_DISK_FULL;
    default: return ERROR_WRITE_FAULT;
    }
}

int CopyFileExW(const uint16_t *existing_name, const uint16_t *new_name, progress_routine progress, void *data,
                int32_t *cancel, uint32_t flags)
{
    char *source_path = to_path(existing_name), *target_path = to_path(new_name);
    int error = 0, source = -1, target = -1, created = 0;
    struct stat info;
    char *buffer = malloc(1 << 16);

    if ((source = open(source_path, O_RDONLY)) < 0 || fstat(source, &info) < 0) {
        error = win32_error(errno);
        goto done;
    }
    if (S_ISDIR(info.st_mode)) {
        error = ERROR_ACCESS_DENIED;
        goto done;
    }
    target = open(target_path, O_WRONLY | O_CREAT | O_TRUNC | ((flags & COPY_FILE_FAIL_IF_EXISTS) ? O_EXCL : 0),
                  info.st_mode & 0777);
    if (target < 0) {
        error = win32_error(errno);
        goto done;
    }
    created = 1;

    int64_t copied = 0;
    uint32_t reason = CALLBACK_STREAM_SWITCH;
    for (;;) {
        if (cancel && *cancel) {
            error = ERROR_REQUEST_ABORTED;
            goto done;
        }
        if (progress) {
            uint32_t answer = progress(info.st_size, copied, info.st_size, copied, 1, reason, NULL, NULL, data);
            if (answer == PROGRESS_CANCEL || answer == PROGRESS_STOP) {
                error = ERROR_REQUEST_ABORTED;
                goto done;
            }
            if (answer == PROGRESS_QUIET)
                progress = NULL;
        }
        reason = CALLBACK_CHUNK_FINISHED;
        ssize_t count = read(source, buffer, 1 << 16);
        if (count < 0) {
            error = win32_error(errno);
            goto done;
        }
        if (count == 0)
            break;
        for (ssize_t written = 0; written < count;) {
            ssize_t n = write(target, buffer + written, count - written);
            if (n < 0) {
                error = win32_error(errno);
                goto done;
            }
            written += n;
        }
        copied += count;
    }

    /* As CopyFileEx, the copy keeps the source's last-write time. */
    struct timespec times[2] = { info.st_atim, info.st_mtim };
    futimens(target, times);

done:
    if (source >= 0)
        close(source);
    if (target >= 0)
        close(target);
    if (error && created)
        unlink(target_path);
    free(buffer);
    free(source_path);
    free(target_path);
    errno = error;
    return error == 0;
}

int AllocConsole(void)
{
    /* A program started from a terminal here already has its console. */
    return 1;
}
