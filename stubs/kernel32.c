/*
 * Stand-in for Windows' kernel32, for running Attrib under Mono on Linux; not the real DLL.
 * It exports only the four entry points that NativeMethods and UnsafeMethods declare. The
 * compression state that FSCTL_SET_COMPRESSION sets is kept on the file itself, in the extended
 * attribute user.compression, so that it lasts from one run to the next. errno is what Mono hands
 * to Marshal.GetLastWin32Error, so each call leaves it at 0 on success.
 */
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/xattr.h>
#include <unistd.h>

#define INVALID_HANDLE_VALUE ((intptr_t)-1)
#define FILE_FLAG_BACKUP_SEMANTICS 0x2000000u
#define GENERIC_ALL 0x10000000u
#define GENERIC_WRITE 0x40000000u
#define FILE_WRITE_DATA 0x2u
#define FSCTL_GET_COMPRESSION 0x9003Cu
#define FSCTL_SET_COMPRESSION 0x9C040u
#define FS_FILE_COMPRESSION 0x10
#define STATE_NAME "user.compression"

/*
 * Opens the file, or the folder with FILE_FLAG_BACKUP_SEMANTICS; the handle is its descriptor. As
 * on Windows, a folder without that flag, and write access to a read-only file, are refused.
 */
intptr_t CreateFileA(const char *name, unsigned access, unsigned share, void *security,
                     unsigned disposition, unsigned flags, void *template_file)
{
    int writing = (access & (GENERIC_ALL | GENERIC_WRITE | FILE_WRITE_DATA)) != 0;
    struct stat st;
    char *path;
    char *c;
    int fd;

    if (strncmp(name, "\\\\.\\", 4) == 0)
        name += 4;
    path = strdup(name);
    if (path == NULL)
        return INVALID_HANDLE_VALUE;
    for (c = path; *c; c++)
        if (*c == '\\')
            *c = '/';
    if (stat(path, &st) != 0)
        fd = -1;
    else if (S_ISDIR(st.st_mode) ? !(flags & FILE_FLAG_BACKUP_SEMANTICS)
                                 : writing && !(st.st_mode & S_IWUSR)) {
        errno = EACCES;
        fd = -1;
    } else
        fd = open(path, writing && !S_ISDIR(st.st_mode) ? O_RDWR : O_RDONLY);
    free(path);
    if (fd < 0)
        return INVALID_HANDLE_VALUE;
    errno = 0;
    return fd;
}

int CloseHandle(intptr_t handle)
{
    if (close((int)handle) != 0)
        return 0;
    errno = 0;
    return 1;
}

int DeviceIoControl(intptr_t handle, unsigned code, int16_t *in, unsigned in_size,
                    int16_t *out, unsigned out_size, unsigned *returned, void *overlapped)
{
    int16_t format = 0;

    if (code == FSCTL_SET_COMPRESSION && in != NULL && in_size >= sizeof format) {
        format = *in;
        if (format == 0) {
            if (fremovexattr((int)handle, STATE_NAME) != 0 && errno != ENODATA)
                return 0;
        } else if (fsetxattr((int)handle, STATE_NAME, &format, sizeof format, 0) != 0) {
            return 0;
        }
        errno = 0;
        return 1;
    }
    if (code == FSCTL_GET_COMPRESSION && out != NULL && out_size >= sizeof format) {
        if (fgetxattr((int)handle, STATE_NAME, &format, sizeof format) < 0) {
            if (errno != ENODATA)
                return 0;
            format = 0;
        }
        *out = format;
        if (returned != NULL)
            *returned = sizeof format;
        errno = 0;
        return 1;
    }
    errno = EINVAL;
    return 0;
}

/* Answers for the one volume that this stand-in serves: it keeps a compression state per file. */
int GetVolumeInformation(const char *root, char *volume_name, int volume_name_size,
                         int *serial, int *max_component, int *flags,
                         char *system_name, int system_name_size)
{
    if (volume_name != NULL && volume_name_size > 0)
        volume_name[0] = '\0';
    if (serial != NULL)
        *serial = 0;
    if (max_component != NULL)
        *max_component = 255;
    if (flags != NULL)
        *flags = FS_FILE_COMPRESSION;
    if (system_name != NULL && system_name_size > 0)
        snprintf(system_name, system_name_size, "xattr");
    errno = 0;
    return 1;
}
