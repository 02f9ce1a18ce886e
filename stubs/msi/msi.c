/* Stand-in for Windows Installer's msi.dll, built only off Windows (as libmsi.so
   beside BravoVio.exe). It installs nothing: it holds the UI level and checks that
   the package opens and carries the installer database's compound-file signature. */
#include <stdio.h>
#include <string.h>

static int ui_level = 1; /* INSTALLUILEVEL_DEFAULT */

int MsiSetInternalUI(int level, void **window)
{
    int previous = ui_level;
    ui_level = level;
    return previous;
}

unsigned int MsiInstallProduct(const char *product, const char *commandLine)
{
    static const unsigned char signature[8] = {0xD0, 0xCF, 0x11, 0xE0, 0xA1, 0xB1, 0x1A, 0xE1};
    unsigned char head[8];
    FILE *package = fopen(product, "rb");
    if (package == NULL)
        return 1619; /* InstallPackageOpenFailed */
    size_t read = fread(head, 1, sizeof head, package);
    fclose(package);
    if (read != sizeof head || memcmp(head, signature, sizeof head) != 0)
        return 1620; /* InstallPackageInvalid */
    return 0; /* Success */
}
