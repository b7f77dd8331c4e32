/* Stand-in for the programmer's service executable (not to be had here), for 007_RegMp3Service.
   A native program, so that its process is named CyMiniProg3Service as the real one is (a Mono
   process is named mono-sgen). Each start appends its arguments as one line to
   CyMiniProg3Service.log beside the executable. Started without arguments it keeps running, as
   the running service does, until it is stopped. Built with: cc -o CyMiniProg3Service.exe CyMiniProg3Service.c */
#include <libgen.h>
#include <limits.h>
#include <stdio.h>
#include <unistd.h>

int main(int argc, char *argv[])
{
    char exe[PATH_MAX], log[PATH_MAX + 32];
    ssize_t n = readlink("/proc/self/exe", exe, sizeof(exe) - 1);
    if (n < 0)
        return 1;
    exe[n] = '\0';
    snprintf(log, sizeof(log), "%s/CyMiniProg3Service.log", dirname(exe));
    FILE *f = fopen(log, "a");
    if (f == NULL)
        return 1;
    for (int i = 1; i < argc; i++)
        fprintf(f, i > 1 ? " %s" : "%s", argv[i]);
    fputc('\n', f);
    fclose(f);
    if (argc == 1)
        for (;;)
            pause();
    return 0;
}
