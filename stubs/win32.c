/* Stand-in for the Windows DLL functions that the program declares: kernel32 GetLongPathNameA,
 * ADVAPI32 EncryptFileW and shell32 ShellExecuteA. The build places it beside App.exe as
 * libkernel32.so, libADVAPI32.so and libshell32.so.
 * Loaded with LD_PRELOAD, it also stands in for the Windows file namespace: in the libc calls with a
 * path that Mono makes, a path holding a drive letter ("C:\Users\u\x", or "/current/folder/C:\Users\u\x"
 * once Mono made it absolute) is mapped onto $WIN_DRIVES/C/Users/u/x. Other paths pass unchanged. */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <dlfcn.h>
#include <fcntl.h>
#include <iconv.h>
#include <limits.h>
#include <spawn.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/time.h>
#include <sys/xattr.h>
#include <unistd.h>
#include <utime.h>

extern char **environ;

/* s with each "\" turned into "/", in place. */
static char *slashes(char *s)
{
    for (char *c = s; *c; c++)
        if (*c == '\\')
            *c = '/';
    return s;
}

/* The host path for p, written into buf; p itself when it holds no drive letter or WIN_DRIVES is unset. */
static const char *map(const char *p, char *buf)
{
    const char *root = getenv("WIN_DRIVES");
    if (!p || !root)
        return p;
    for (const char *s = p; *s; s++) {
        if ((s == p || s[-1] == '/') && isalpha((unsigned char)s[0]) && s[1] == ':'
            && (s[2] == '\\' || s[2] == '/' || !s[2])) {
            if (snprintf(buf, PATH_MAX, "%s/%c%s", root, toupper((unsigned char)s[0]), s + 2) >= PATH_MAX)
                return p;
            slashes(buf + strlen(root));
            return buf;
        }
    }
    return p;
}

#define REAL(name) static __typeof__(name) *real; if (!real) real = dlsym(RTLD_NEXT, #name)
#define ONE_PATH(type, name, params, args) \
    type name params { char b[PATH_MAX]; REAL(name); p = map(p, b); return real args; }
#define TWO_PATHS(name) \
    int name(const char *p, const char *q) \
    { char b[PATH_MAX], c[PATH_MAX]; REAL(name); return real(map(p, b), map(q, c)); }

ONE_PATH(int, access, (const char *p, int mode), (p, mode))
ONE_PATH(int, chmod, (const char *p, mode_t mode), (p, mode))
ONE_PATH(int, stat, (const char *p, struct stat *st), (p, st))
ONE_PATH(int, lstat, (const char *p, struct stat *st), (p, st))
ONE_PATH(int, mkdir, (const char *p, mode_t mode), (p, mode))
ONE_PATH(DIR *, opendir, (const char *p), (p))
ONE_PATH(ssize_t, readlink, (const char *p, char *out, size_t size), (p, out, size))
ONE_PATH(char *, realpath, (const char *p, char *out), (p, out))
ONE_PATH(int, rmdir, (const char *p), (p))
ONE_PATH(int, unlink, (const char *p), (p))
ONE_PATH(int, utime, (const char *p, const struct utimbuf *times), (p, times))
ONE_PATH(int, utimes, (const char *p, const struct timeval times[2]), (p, times))
TWO_PATHS(rename)
TWO_PATHS(link)
TWO_PATHS(symlink)

int open(const char *p, int flags, ...)
{
    char b[PATH_MAX];
    mode_t mode = 0;
    REAL(open);
    if (flags & (O_CREAT | O_TMPFILE)) {
        va_list a;
        va_start(a, flags);
        mode = va_arg(a, int);
        va_end(a);
    }
    return real(map(p, b), flags, mode);
}

/* Copies an existing path unchanged and returns its length; 0 when it is missing, and the size needed
 * (with the closing 0) when it does not fit. */
unsigned int GetLongPathNameA(const char *shortPath, char *longPath, unsigned int size)
{
    char b[PATH_MAX];
    struct stat st;
    size_t n = strlen(shortPath);
    if (stat(map(shortPath, b), &st) != 0)
        return 0;
    if (n >= size)
        return n + 1;
    memcpy(longPath, shortPath, n + 1);
    return n;
}

/* Windows' file encryption is not rebuilt: the path, in UTF-16, is marked with the attribute
 * user.encrypted. */
int EncryptFileW(const unsigned short *path)
{
    char u[PATH_MAX], b[PATH_MAX], *in = (char *)path, *out = u;
    size_t n = 0, left = sizeof u - 1;
    while (path[n])
        n++;
    n *= 2;
    iconv_t cd = iconv_open("UTF-8", "UTF-16LE");
    size_t r = iconv(cd, &in, &n, &out, &left);
    iconv_close(cd);
    *out = 0;
    return r != (size_t)-1 && setxattr(map(u, b), "user.encrypted", "1", 1, 0) == 0;
}

/* Starts the file, with its parameters when given, as a new process working in the given directory:
 * above 32 on success, 2 when the file is not there, 0 when it can not start there (as when the
 * directory is not a folder). "\" is read as a separator. */
int ShellExecuteA(void *hwnd, const char *operation, const char *file, const char *parameters,
                  const char *directory, int showCommand)
{
    char f[PATH_MAX], b[PATH_MAX], d[PATH_MAX], e[PATH_MAX];
    pid_t pid;
    posix_spawn_file_actions_t actions;
    snprintf(f, sizeof f, "%s", file);
    snprintf(d, sizeof d, "%s", directory ? directory : "");
    char *argv[] = { (char *)map(slashes(f), b), (char *)parameters, NULL };
    if (access(argv[0], F_OK) != 0)
        return 2;
    posix_spawn_file_actions_init(&actions);
    if (directory)
        posix_spawn_file_actions_addchdir_np(&actions, map(slashes(d), e));
    return posix_spawn(&pid, argv[0], &actions, NULL, argv, environ) == 0 ? 42 : 0;
}
