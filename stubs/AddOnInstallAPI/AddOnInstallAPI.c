/* Stand-in for the host client's AddOnInstallAPI.dll, the library through which Installer.exe reports to the
   client. Built as libAddOnInstallAPI.so (mapped by Installer.exe.config). Each call records what it was told:
   one line printed to stdout and appended to AddOnInstallAPI.log beside this library. Strings come as ANSI
   char*, Booleans as 4-byte ints. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdarg.h>
#include <stdio.h>
#include <string.h>

static void Record(const char *strFormat, ...)
{
    char strLine[4096], strLog[4096], *p;
    va_list args;
    Dl_info info;
    FILE *f;

    va_start(args, strFormat);
    vsnprintf(strLine, sizeof strLine, strFormat, args);
    va_end(args);
    printf("AddOnInstallAPI: %s\n", strLine);
    fflush(stdout);

    dladdr((void *)Record, &info);
    snprintf(strLog, sizeof strLog - 32, "%s", info.dli_fname);
    p = strrchr(strLog, '/');
    strcpy(p ? p + 1 : strLog, "AddOnInstallAPI.log");
    if ((f = fopen(strLog, "a")) != NULL) {
        fprintf(f, "%s\n", strLine);
        fclose(f);
    }
}

int EndInstallEx(const char *str, int b) { Record("EndInstallEx \"%s\" %d", str ? str : "", b); return 0; }
int EndUninstall(const char *str, int b) { Record("EndUninstall \"%s\" %d", str ? str : "", b); return 0; }
int SetAddOnFolder(const char *strPath) { Record("SetAddOnFolder \"%s\"", strPath ? strPath : ""); return 0; }
int RestartNeeded(void) { Record("RestartNeeded"); return 0; }
int B1Info(char **lpBuffer, int length) { Record("B1Info %d", length); return 0; }
