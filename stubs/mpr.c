/* Stand-in for Windows' mpr.dll, the two calls that autoupdate declares. A UNC path \\server\share\path
   is the folder $UNC_ROOT/server/share/path. Connecting drive Z: to it makes both forms of Z: paths that
   Mono uses reach it from the working folder: a link Z: to the folder (Z:/name) and, for each file the
   folder holds, a link named literally Z:\name that bears the file's times, as Mono reads a link's own
   times. Build: gcc -shared -fPIC -o mpr.dll mpr.c */
#include <dirent.h>
#include <fcntl.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define ERROR_ALREADY_ASSIGNED 85
#define ERROR_BAD_NET_NAME 67
#define ERROR_NOT_CONNECTED 2250

typedef struct {
    int dwScope, dwType, dwDisplayType, dwUsage;
    char *lpLocalName, *lpRemoteName, *lpComment, *lpProvider;
} NETRESOURCEA;

int WNetCancelConnection2A(const char *lpName, int dwFlags, int fForce)
{
    size_t n = strlen(lpName);
    struct dirent *e;
    struct stat st;
    DIR *d = opendir(".");

    if (d) {
        while ((e = readdir(d)))
            if (!strncmp(e->d_name, lpName, n) && e->d_name[n] == '\\'
                && !lstat(e->d_name, &st) && S_ISLNK(st.st_mode))
                unlink(e->d_name);
        closedir(d);
    }
    if (lstat(lpName, &st) || !S_ISLNK(st.st_mode))
        return ERROR_NOT_CONNECTED;
    return unlink(lpName) ? ERROR_NOT_CONNECTED : 0;
}

int WNetAddConnection2A(NETRESOURCEA *lpNetResource, const char *lpPassword, const char *lpUserName, int dwFlags)
{
    const char *root = getenv("UNC_ROOT"), *drive = lpNetResource->lpLocalName;
    char folder[4096], name[4096], target[8192], *p;
    struct timespec times[2];
    struct dirent *e;
    struct stat st;
    DIR *d;

    if (!root || strncmp(lpNetResource->lpRemoteName, "\\\\", 2))
        return ERROR_BAD_NET_NAME;
    snprintf(folder, sizeof folder, "%s/%s", root, lpNetResource->lpRemoteName + 2);
    for (p = folder + strlen(root); *p; p++)
        if (*p == '\\')
            *p = '/';
    if (!(d = opendir(folder)))
        return ERROR_BAD_NET_NAME;
    if (symlink(folder, drive)) {
        closedir(d);
        return ERROR_ALREADY_ASSIGNED;
    }
    while ((e = readdir(d)))
        if (strcmp(e->d_name, ".") && strcmp(e->d_name, "..")) {
            snprintf(name, sizeof name, "%s\\%s", drive, e->d_name);
            snprintf(target, sizeof target, "%s/%s", folder, e->d_name);
            if (!symlink(target, name) && !stat(target, &st)) {
                times[0] = st.st_atim;
                times[1] = st.st_mtim;
                utimensat(AT_FDCWD, name, times, AT_SYMLINK_NOFOLLOW);
            }
        }
    closedir(d);
    return 0;
}
