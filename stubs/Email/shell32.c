/* Stand-in for the Windows shell opening a link (ShellExecute, which Process.Start(url) stands
 * for): a bare mailto:, http: or https: link is opened by the link handler on PATH (xdg-open).
 * Mono 6.8 (Debian 6.8.0.105) finds xdg-open but never runs it: after its first attempt, to start
 * the link as a program, fails, its Unix process creation returns on that failure. Preloaded
 * (LD_PRELOAD) into mono, this library lets that look-up find the link as a program on PATH and,
 * when Mono starts it, runs xdg-open with the link instead. Other files and programs pass through.
 * Built as libshell32.so next to the program. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

static char *Link;

/* the link in a path Mono looks up as <folder>/<link>, else NULL */
static char *link_in (const char *path)
{
	const char *schemes[] = { "/mailto:", "/http:", "/https:" };
	for (int i = 0; i < 3; i++)
	{
		char *l = strstr (path, schemes[i]);
		if (l != NULL) return l + 1;
	}
	return NULL;
}

/* Mono's look-up: the link is there and may be run; the whole link is kept, since Mono splits it
 * into arguments at its spaces */
int access (const char *path, int mode)
{
	char *l = link_in (path);
	if (l == NULL) return ((int (*) (const char *, int)) dlsym (RTLD_NEXT, "access")) (path, mode);
	free (Link);
	Link = strdup (l);
	return 0;
}

/* and it is a program file */
int stat (const char *path, struct stat *buf)
{
	if (link_in (path) == NULL) return ((int (*) (const char *, struct stat *)) dlsym (RTLD_NEXT, "stat")) (path, buf);
	memset (buf, 0, sizeof *buf);
	buf->st_mode = S_IFREG | 0755;
	return 0;
}

/* Mono starting the link, in its child process: xdg-open runs with the link */
int execve (const char *path, char *const argv[], char *const envp[])
{
	if (Link != NULL && link_in (path) != NULL)
		execvpe ("xdg-open", (char *[]) { "xdg-open", Link, NULL }, envp);
	return ((int (*) (const char *, char *const[], char *const[])) dlsym (RTLD_NEXT, "execve")) (path, argv, envp);
}
