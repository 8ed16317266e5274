/*
 * Stand-in for shell32.dll (Windows), built into bin/libshell32.so, where Mono resolves
 * "shell32.dll". Only the function that the parts call:
 *   SHGetSpecialFolderPath  (Go9ManualAddIme's UserAccessControl: CSIDL_PROFILE and CSIDL_COMMON_APPDATA)
 *
 * CSIDL_PROFILE is $HOME; CSIDL_COMMON_APPDATA is the folder that the setting
 * GOING_COMMON_APPDATA names, by default $HOME/ProgramData. Nothing is created.
 */
#include <stdio.h>
#include <stdlib.h>

#define CSIDL_COMMON_APPDATA 0x23
#define CSIDL_PROFILE 0x28
#define MAX_PATH 260

/* The buffer is a char* of MAX_PATH bytes (the declaration is ANSI: UTF-8 under Mono). Returns
 * 1 after writing the folder, 0 for another CSIDL or a folder that does not fit. */
int SHGetSpecialFolderPath(void *hwndOwner, char *lpszPath, int nFolder, int fCreate)
{
    const char *home = getenv("HOME"), *common = getenv("GOING_COMMON_APPDATA");
    int n;
    if (nFolder == CSIDL_PROFILE && home) n = snprintf(lpszPath, MAX_PATH, "%s", home);
    else if (nFolder == CSIDL_COMMON_APPDATA && common) n = snprintf(lpszPath, MAX_PATH, "%s", common);
    else if (nFolder == CSIDL_COMMON_APPDATA && home) n = snprintf(lpszPath, MAX_PATH, "%s/ProgramData", home);
    else return 0;
    return n < MAX_PATH;
}
