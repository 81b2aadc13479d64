/* Stand-in for XHWYSafeUSBapi.dll, the Windows driver of the XHWY secure USB drive, which can't be
   had here. It simulates the drive as the folder that XHWY_DRIVE names (see drive.h). Its LUNs are
   that folder's sub-folders in name order, at most four, each named by its drive letter, with its
   read and write protection in the file "protect" inside it. Its private user area is 512-byte
   sectors in the file "private", stored as they are given. Built into libXHWYSafeUSBapi.so by
   Stubs.targets. */
#include <dirent.h>
#include "drive.h"

#define DRIVE "XHWY_DRIVE"
#define SECTOR 512
#define MOST_LUNS 4

static int is_lun(const struct dirent *entry)
{
    return entry->d_type == DT_DIR && entry->d_name[0] != '.';
}

/* Puts the path of LUN lun's protection file, relative to the drive folder, into name and returns
   the LUN's drive letter; returns 0 for a LUN that the drive lacks. */
static char lun_protect_file(intptr_t handle, unsigned char lun, char *name, size_t size)
{
    struct dirent **list;
    char letter = 0;
    const char *folder = drive_folder(DRIVE);
    int count, i;
    if (!valid_handle(handle) || !folder)
        return 0;
    count = scandir(folder, &list, is_lun, alphasort);
    if (count < 0)
        return 0;
    if (lun < count && lun < MOST_LUNS && snprintf(name, size, "%s/protect", list[lun]->d_name) < (int)size)
        letter = list[lun]->d_name[0];
    for (i = 0; i < count; i++)
        free(list[i]);
    free(list);
    return letter;
}

intptr_t xhwy_OpenUDisk(const unsigned char *key)
{
    (void)key; /* any key opens the drive */
    return open_handle(DRIVE);
}

void xhwy_CloseUDisk(intptr_t handle)
{
    close_handle(handle);
}

unsigned char xhwy_GetLunLabel(intptr_t handle, unsigned char lun)
{
    char name[512];
    return (unsigned char)lun_protect_file(handle, lun, name, sizeof name);
}

int xhwy_IsWriteProtect(intptr_t handle, unsigned char lun)
{
    char name[512];
    unsigned char flags[2];
    return lun_protect_file(handle, lun, name, sizeof name) && read_area(DRIVE, name, 0, flags, 2) && flags[1];
}

int xhwy_SetDiskProtect(intptr_t handle, unsigned char lun, int bRead, int bWrite)
{
    char name[512];
    unsigned char flags[2] = { bRead != 0, bWrite != 0 };
    return lun_protect_file(handle, lun, name, sizeof name) && write_area(DRIVE, name, 0, flags, 2);
}

int xhwy_WritePrivateUserSectorEncrypt(intptr_t handle, unsigned char SectoroffsetInBuf, const unsigned char *buffer, unsigned char SectorNumber)
{
    return valid_handle(handle) && write_area(DRIVE, "private", (long)SectoroffsetInBuf * SECTOR, buffer, (size_t)SectorNumber * SECTOR);
}

int xhwy_ReadPrivateUserSectorDecrypt(intptr_t handle, unsigned char SectoroffsetInBuf, unsigned char *buffer, unsigned char SectorNumber)
{
    return valid_handle(handle) && read_area(DRIVE, "private", (long)SectoroffsetInBuf * SECTOR, buffer, (size_t)SectorNumber * SECTOR);
}
