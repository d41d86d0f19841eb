/* Stand-in for Windows Installer (msi.dll), which Linux does not have. Only the functions the
   software update calls (SoftwareUpdater.InstallProduct): MsiSetInternalUI and MsiInstallProductA.
   It installs nothing: MsiInstallProductA opens the package it is given and answers as Windows
   Installer does for it: ERROR_SUCCESS (0) for a readable Windows Installer package (a compound
   document: it starts with D0 CF 11 E0 A1 B1 1A E1), ERROR_INSTALL_PACKAGE_OPEN_FAILED (1619) when
   it cannot be opened or read, ERROR_INSTALL_PACKAGE_INVALID (1620) for any other file.
   MsiSetInternalUI keeps the UI level and answers the previous one (there is no UI here). */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define ERROR_SUCCESS 0
#define ERROR_INVALID_PARAMETER 87
#define ERROR_INSTALL_PACKAGE_OPEN_FAILED 1619
#define ERROR_INSTALL_PACKAGE_INVALID 1620
#define INSTALLUILEVEL_NOCHANGE 0
#define INSTALLUILEVEL_DEFAULT 1
#define INSTALLUILEVEL_FULL 5

static int uilevel = INSTALLUILEVEL_DEFAULT;

int MsiSetInternalUI(int level, void *window)
{
    int previous = uilevel;
    (void)window;
    if ((level & 7) > INSTALLUILEVEL_FULL) return INSTALLUILEVEL_NOCHANGE;
    if (level != INSTALLUILEVEL_NOCHANGE) uilevel = level;
    return previous;
}

unsigned int MsiInstallProductA(const char *packagepath, const char *commandline)
{
    static const unsigned char signature[8] = {0xD0, 0xCF, 0x11, 0xE0, 0xA1, 0xB1, 0x1A, 0xE1};
    unsigned char head[8];
    char *path, *cut;
    FILE *package;
    size_t got;
    (void)commandline;
    if (packagepath == NULL || packagepath[0] == 0) return ERROR_INVALID_PARAMETER;
    /* the code passes Windows paths: backslash separators, maybe a drive letter */
    if (((packagepath[0] | 32) >= 'a' && (packagepath[0] | 32) <= 'z') && packagepath[1] == ':') packagepath += 2;
    path = strdup(packagepath);
    if (path == NULL) return ERROR_INSTALL_PACKAGE_OPEN_FAILED;
    for (cut = path; *cut; cut++) if (*cut == '\\') *cut = '/';
    package = fopen(path, "rb");
    free(path);
    if (package == NULL) return ERROR_INSTALL_PACKAGE_OPEN_FAILED;
    got = fread(head, 1, sizeof head, package);
    if (ferror(package)) got = (size_t)-1;
    fclose(package);
    if (got == (size_t)-1) return ERROR_INSTALL_PACKAGE_OPEN_FAILED;
    return got == sizeof head && memcmp(head, signature, sizeof head) == 0 ? ERROR_SUCCESS : ERROR_INSTALL_PACKAGE_INVALID;
}
