/* Stand-in for the ERP client ProjectKH.exe, a host program that is not part of this project: it adds a
   line with the arguments it was started with to ProjectKH.log beside itself, then runs until it is ended.
   It is native so that Mono names its process ProjectKH. Build: gcc -o ProjectKH.exe ProjectKH.c */
#include <stdio.h>
#include <string.h>
#include <unistd.h>

int main(int argc, char **argv)
{
    char path[4096];
    ssize_t n = readlink("/proc/self/exe", path, sizeof path - 16);
    FILE *log;
    int i;

    if (n < 0)
        return 1;
    path[n] = 0;
    strcpy(strrchr(path, '/') + 1, "ProjectKH.log");
    if (!(log = fopen(path, "a")))
        return 1;
    for (i = 1; i < argc; i++)
        fprintf(log, i > 1 ? " %s" : "%s", argv[i]);
    fputc('\n', log);
    fclose(log);
    for (;;)
        pause();
}
