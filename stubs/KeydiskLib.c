/* Stand-in for KeydiskLib.dll, the Windows driver of the Keydisk secure USB drive, which can't be
   had here. It simulates the drive as the folder that KEYDISK_DRIVE names (see drive.h): its
   1024-byte key area is the file "key" in that folder, its write protection the files
   "user_protect" and "manager_protect", and its drive letter the first letter of the folder's
   own name. Built into libKeydiskLib.so by Stubs.targets. */
#include "drive.h"

#define DRIVE "KEYDISK_DRIVE"
#define KEY_AREA 1024
#define MODEL 2 /* the drive's model number, which KEYDISK_VER reports */

intptr_t KEYDISK_Open(int psword)
{
    (void)psword; /* any code opens the drive */
    return open_handle(DRIVE);
}

void KEYDISK_Close(intptr_t handle)
{
    close_handle(handle);
}

int KEYDISK_VER(void)
{
    return drive_folder(DRIVE) ? MODEL : 0;
}

int KEYDISK_Read(intptr_t handle, unsigned char *buffer)
{
    return valid_handle(handle) && read_area(DRIVE, "key", 0, buffer, KEY_AREA);
}

int KEYDISK_Write(intptr_t handle, const unsigned char *buffer)
{
    return valid_handle(handle) && write_area(DRIVE, "key", 0, buffer, KEY_AREA);
}

/* ptn 0 is the user's write protection, 1 the manager's. */
int KEYDISK_wProtect(intptr_t handle, int ptn, int iVer, int wProtect)
{
    unsigned char flag = wProtect != 0;
    if (!valid_handle(handle) || (ptn != 0 && ptn != 1) || iVer != MODEL)
        return 0;
    return write_area(DRIVE, ptn ? "manager_protect" : "user_protect", 0, &flag, 1);
}

unsigned char KEYDISK_SecondDrive(intptr_t handle)
{
    const char *folder = drive_folder(DRIVE);
    size_t end;
    if (!valid_handle(handle) || !folder)
        return 0;
    end = strlen(folder);
    while (end > 1 && folder[end - 1] == '/')
        end--;
    while (end > 0 && folder[end - 1] != '/')
        end--;
    return (unsigned char)folder[end];
}
