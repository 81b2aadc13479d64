/* Shared by the drive stand-ins in this folder, which simulate a plugged-in secure USB drive in
   place of its maker's Windows driver. The drive is the folder that an environment variable names:
   it is plugged in while that folder exists, and what the drive stores lives in files inside it.
   A handle is a number that open gave out and close has not yet taken back. */
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

static intptr_t *handles;
static size_t handle_count;
static intptr_t last_handle;

/* The drive folder, or NULL when no drive is plugged in. */
static const char *drive_folder(const char *variable)
{
    const char *folder = getenv(variable);
    struct stat info;
    return folder && stat(folder, &info) == 0 && S_ISDIR(info.st_mode) ? folder : NULL;
}

static intptr_t open_handle(const char *variable)
{
    intptr_t *grown;
    if (!drive_folder(variable))
        return 0;
    grown = realloc(handles, (handle_count + 1) * sizeof *handles);
    if (!grown)
        return 0;
    handles = grown;
    return handles[handle_count++] = ++last_handle;
}

static size_t handle_index(intptr_t handle)
{
    size_t i = 0;
    while (i < handle_count && handles[i] != handle)
        i++;
    return i;
}

static int valid_handle(intptr_t handle)
{
    return handle_index(handle) < handle_count;
}

static void close_handle(intptr_t handle)
{
    size_t i = handle_index(handle);
    if (i < handle_count)
        handles[i] = handles[--handle_count];
}

/* Opens the file name, a path inside the drive folder; NULL with errno set when that fails. */
static FILE *open_file(const char *variable, const char *name, const char *mode)
{
    char path[4096];
    const char *folder = drive_folder(variable);
    errno = ENODEV;
    if (!folder || snprintf(path, sizeof path, "%s/%s", folder, name) >= (int)sizeof path)
        return NULL;
    return fopen(path, mode);
}

/* Reads size bytes from offset in the file name into buffer. What the file lacks, the whole of it
   when it is missing, reads as zeros. Returns 0 when no drive is plugged in or on a file error. */
static int read_area(const char *variable, const char *name, long offset, unsigned char *buffer, size_t size)
{
    size_t got = 0;
    int ok = 1;
    FILE *file = open_file(variable, name, "rb");
    if (!file && errno != ENOENT)
        return 0;
    if (file) {
        if (fseek(file, offset, SEEK_SET) == 0)
            got = fread(buffer, 1, size, file);
        ok = !ferror(file);
        fclose(file);
    }
    memset(buffer + got, 0, size - got);
    return ok;
}

/* Writes size bytes from buffer at offset in the file name, creating it. Returns 0 when no drive
   is plugged in or on a file error. */
static int write_area(const char *variable, const char *name, long offset, const unsigned char *buffer, size_t size)
{
    int ok;
    FILE *file = open_file(variable, name, "r+b");
    if (!file && errno == ENOENT)
        file = open_file(variable, name, "w+b");
    if (!file)
        return 0;
    ok = fseek(file, offset, SEEK_SET) == 0 && fwrite(buffer, 1, size, file) == size;
    return fclose(file) == 0 && ok;
}
