/*
 * stubs/winmm/winmm.c - a stand-in for winmm.dll, the Windows sound DLL that LASounds calls.
 * Built as libwinmm.so, which Mono loads for DllImport("winmm.dll") when it lies beside the
 * program or on LD_LIBRARY_PATH:
 *
 *     cc -shared -fPIC -o libwinmm.so stubs/winmm/winmm.c
 *
 * It plays nothing. PlaySound(name, hmod, flags), as LASounds declares it (the name comes as a
 * char*), reads the name with its backslashes as "/". When that file exists it appends the line
 * "path 0xFLAGS" to the file named by the environment variable WINMM_PLAYLOG (standard error
 * when unset) and returns 1; for a missing file it returns 0 and writes nothing.
 */
#include <stdio.h>
#include <stdlib.h>
#include <unistd.h>

int PlaySound(const char *name, int hmod, int flags)
{
    char path[4096];
    char *p;
    const char *logname;
    FILE *log;

    (void)hmod;
    if (name == NULL)
        return 0;
    snprintf(path, sizeof path, "%s", name);
    for (p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    if (access(path, F_OK) != 0)
        return 0;
    logname = getenv("WINMM_PLAYLOG");
    log = logname ? fopen(logname, "a") : stderr;
    if (log != NULL) {
        fprintf(log, "%s 0x%X\n", path, (unsigned)flags);
        if (log != stderr)
            fclose(log);
    }
    return 1;
}
