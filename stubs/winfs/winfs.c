/* Stand-in for the Windows file system's path rules, which the programs rely on: loaded into Mono
 * with LD_PRELOAD (together with MONO_IOMAP=all), it makes '\' a path separator and lets every
 * name of a path match a file or folder of any letter case, as on Windows. It wraps the libc calls
 * through which the Mono runtime reaches the file system, maps their path arguments and hands on
 * to the real calls. A name that nothing matches stays as written, so new files keep their case. */
#define _GNU_SOURCE
#include <dirent.h>
#include <dlfcn.h>
#include <fcntl.h>
#include <limits.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <sys/time.h>
#include <unistd.h>
#include <utime.h>

#define REAL(name) static __typeof__(name) *real_##name; if (!real_##name) real_##name = dlsym(RTLD_NEXT, #name)

static int exists(const char *p)
{
	REAL(lstat);
	struct stat st;
	return real_lstat(p, &st) == 0;
}

/* Writes into out (PATH_MAX bytes) the path that p means on Windows. */
static const char *map(const char *p, char *out)
{
	if (p == NULL) return p;
	size_t n = strlen(p);
	if (n >= PATH_MAX) return p;
	for (size_t i = 0; i <= n; i++) out[i] = p[i] == '\\' ? '/' : p[i];
	if (exists(out)) return out;
	REAL(opendir);
	char done[PATH_MAX] = "";
	char *rest = out, *slash;
	size_t len = 0;
	if (*rest == '/') { strcpy(done, "/"); len = 1; rest++; }
	while (*rest) {
		slash = strchr(rest, '/');
		size_t clen = slash ? (size_t)(slash - rest) : strlen(rest);
		char name[NAME_MAX + 1];
		if (clen > NAME_MAX) return out;
		memcpy(name, rest, clen);
		name[clen] = 0;
		if (len + clen + 2 >= PATH_MAX) return out;
		char *at = done + len;
		strcpy(at, name);
		if (clen && strcmp(name, ".") && strcmp(name, "..") && !exists(done)) {
			*at = 0;
			DIR *d = real_opendir(len ? done : ".");
			strcpy(at, name);
			if (d) {
				struct dirent *e;
				while ((e = readdir(d)) != NULL)
					if (strcasecmp(e->d_name, name) == 0) { strcpy(at, e->d_name); break; }
				closedir(d);
			}
		}
		len += strlen(at);
		if (slash) { done[len++] = '/'; done[len] = 0; rest = slash + 1; } else break;
	}
	strcpy(out, done);
	return out;
}

#define ONE(ret, name, params, args) \
	ret name params { REAL(name); char b[PATH_MAX]; path = map(path, b); return real_##name args; }

/* open and open64 take a mode only when they create a file. */
#define OPEN(name) \
	int name(const char *path, int flags, ...) { REAL(name); char b[PATH_MAX]; mode_t mode = 0; \
		if (flags & (O_CREAT | O_TMPFILE)) { va_list ap; va_start(ap, flags); mode = va_arg(ap, mode_t); va_end(ap); } \
		return real_##name(map(path, b), flags, mode); }
OPEN(open)
OPEN(open64)
ONE(FILE *, fopen, (const char *path, const char *m), (path, m))
ONE(FILE *, fopen64, (const char *path, const char *m), (path, m))
ONE(int, stat, (const char *path, struct stat *s), (path, s))
ONE(int, lstat, (const char *path, struct stat *s), (path, s))
ONE(int, fstatat, (int fd, const char *path, struct stat *s, int f), (fd, path, s, f))
ONE(int, access, (const char *path, int m), (path, m))
ONE(DIR *, opendir, (const char *path), (path))
ONE(int, mkdir, (const char *path, mode_t m), (path, m))
ONE(int, unlink, (const char *path), (path))
ONE(int, rmdir, (const char *path), (path))
ONE(int, remove, (const char *path), (path))
ONE(int, chdir, (const char *path), (path))
ONE(int, chmod, (const char *path, mode_t m), (path, m))
ONE(char *, realpath, (const char *path, char *r), (path, r))
ONE(ssize_t, readlink, (const char *path, char *r, size_t n), (path, r, n))
ONE(int, utime, (const char *path, const struct utimbuf *t), (path, t))
ONE(int, utimes, (const char *path, const struct timeval t[2]), (path, t))
ONE(int, utimensat, (int fd, const char *path, const struct timespec t[2], int f), (fd, path, t, f))
ONE(int, execv, (const char *path, char *const a[]), (path, a))
ONE(int, execve, (const char *path, char *const a[], char *const e[]), (path, a, e))
ONE(int, execvp, (const char *path, char *const a[]), (path, a))

#define TWO(name) \
	int name(const char *from, const char *to) { REAL(name); char b1[PATH_MAX], b2[PATH_MAX]; \
		return real_##name(map(from, b1), map(to, b2)); }
TWO(rename)
TWO(link)
TWO(symlink)
