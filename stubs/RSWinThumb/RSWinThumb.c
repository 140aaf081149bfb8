/* Stands in for the Windows RSWinThumb library, which cannot be had outside Windows. Instead of the
   shell's thumbnail it writes, through ImageMagick's convert, the first frame of the source as a PNG
   that fits in size x size. Returns nonzero when convert succeeds. */
#include <spawn.h>
#include <stdint.h>
#include <stdio.h>
#include <sys/wait.h>

extern char **environ;

int RSGetWinThumbPNG(const char *sInputFileName, const char *sOutputFileName, int64_t nSize)
{
    char sSrc[4100], sGeometry[48], sDes[4100];
    pid_t pid;
    int nStatus;

    if (snprintf(sSrc, sizeof sSrc, "%s[0]", sInputFileName) >= (int)sizeof sSrc ||
        snprintf(sDes, sizeof sDes, "png:%s", sOutputFileName) >= (int)sizeof sDes)
        return 0;
    snprintf(sGeometry, sizeof sGeometry, "%lldx%lld", (long long)nSize, (long long)nSize);
    char *argv[] = {"convert", sSrc, "-thumbnail", sGeometry, sDes, NULL};
    if (posix_spawnp(&pid, "convert", NULL, NULL, argv, environ) != 0)
        return 0;
    if (waitpid(pid, &nStatus, 0) != pid)
        return 0;
    return WIFEXITED(nStatus) && WEXITSTATUS(nStatus) == 0;
}
