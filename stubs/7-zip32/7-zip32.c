/* Stand-in for 7-zip32.dll (the Common Archiver API DLL of 7-Zip), for the exports that
   LboxSevenZip binds: SevenZip, SevenZipGetRunning, SevenZipOpenArchive, SevenZipFindFirst,
   SevenZipFindNext, SevenZipCloseArchive. The work is handed on to Debian's `7z` (p7zip-full),
   run directly with posix_spawn (no shell). Built as stubs/build/7-zip32.dll and loaded by name
   through the Kernel32 stand-in's LoadLibrary. Strings are ANSI (UTF-8 here). */
#define _GNU_SOURCE
#include <fcntl.h>
#include <fnmatch.h>
#include <spawn.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/wait.h>
#include <unistd.h>

extern char **environ;

/* INDIVIDUALINFO as LboxSevenZip marshals it (560 bytes). */
typedef struct {
  unsigned int dwOriginalSize, dwCompressedSize, dwCRC, uFlag, uOSType;
  unsigned short wRatio, wDate, wTime;
  char szFileName[513], dummy1[3], szAttribute[8], szMode[8];
} INDIVIDUALINFO;

typedef struct { INDIVIDUALINFO *e; int n, pos; char *wild; } Archive;

static volatile int running;

/* Runs 7z with argv (argv[0] is "7z"); returns what it prints (stdout and stderr), and its exit
   code in *status (-1 when it could not run). */
static char *run7z(char **argv, int *status) {
  int fd[2], len = 0, cap = 4096, r;
  char *out = malloc(cap);
  pid_t pid;
  posix_spawn_file_actions_t fa;
  *status = -1;
  out[0] = 0;
  if (pipe2(fd, O_CLOEXEC)) return out;
  posix_spawn_file_actions_init(&fa);
  posix_spawn_file_actions_addopen(&fa, 0, "/dev/null", O_RDONLY, 0);
  posix_spawn_file_actions_adddup2(&fa, fd[1], 1);
  posix_spawn_file_actions_adddup2(&fa, fd[1], 2);
  r = posix_spawnp(&pid, "7z", &fa, NULL, argv, environ);
  posix_spawn_file_actions_destroy(&fa);
  close(fd[1]);
  if (r == 0) {
    while ((r = read(fd[0], out + len, cap - len - 1)) > 0)
      if ((len += r) == cap - 1) out = realloc(out, cap *= 2);
    out[len] = 0;
    if (waitpid(pid, &r, 0) == pid && WIFEXITED(r)) *status = WEXITSTATUS(r);
  }
  close(fd[0]);
  return out;
}

/* Copies s into dst of size bytes, cut so that no UTF-8 character is split. */
static void copy_cut(char *dst, const char *s, int size) {
  int len = strlen(s);
  if (size <= 0) return;
  if (len > size - 1) {
    len = size - 1;
    while (len > 0 && ((unsigned char)s[len] & 0xC0) == 0x80) len--;
  }
  memcpy(dst, s, len);
  dst[len] = 0;
}

/* Command line: arguments separated by blanks, double quotes group blanks into one. */
int SevenZip(void *hwnd, const char *cmd, char *out, int size) {
  char *buf = malloc(strlen(cmd) + 1), *w = buf, **argv = calloc(strlen(cmd) / 2 + 3, sizeof(char *));
  int argc = 1, quoted = 0, status;
  argv[0] = "7z";
  for (const char *p = cmd; *p;) {
    while (*p == ' ' || *p == '\t') p++;
    if (!*p) break;
    argv[argc++] = w;
    for (; *p && (quoted || (*p != ' ' && *p != '\t')); p++)
      if (*p == '"') quoted = !quoted; else *w++ = *p;
    *w++ = 0;
  }
  running = 1;
  char *text = run7z(argv, &status);
  running = 0;
  if (out) copy_cut(out, text, size);
  free(text); free(buf); free(argv);
  return status == 0 ? 0 : status < 0 ? 0x8000 : status;
}

int SevenZipGetRunning(void) { return running; }

/* Modified "YYYY-MM-DD HH:MM:SS" as DOS date and time. */
static void dos_time(const char *v, INDIVIDUALINFO *e) {
  int y, mo, d, h, mi, s;
  if (sscanf(v, "%d-%d-%d %d:%d:%d", &y, &mo, &d, &h, &mi, &s) != 6) return;
  e->wDate = (y - 1980) << 9 | mo << 5 | d;
  e->wTime = h << 11 | mi << 5 | s / 2;
}

void *SevenZipOpenArchive(void *hwnd, const char *file, int mode) {
  char *argv[] = {"7z", "l", "-slt", "-ba", "--", (char *)file, NULL};
  int status;
  char *text = run7z(argv, &status), *line, *next;
  Archive *a = NULL;
  if (status == 0) {
    a = calloc(1, sizeof *a);
    for (line = text; line && *line; line = next) {
      if ((next = strchr(line, '\n'))) *next++ = 0;
      char *v = strstr(line, " = ");
      if (!v) continue;
      *v = 0; v += 3;
      if (!strcmp(line, "Path")) {
        a->e = realloc(a->e, ++a->n * sizeof *a->e);
        memset(&a->e[a->n - 1], 0, sizeof *a->e);
        copy_cut(a->e[a->n - 1].szFileName, v, 513);
      }
      if (!a->n) continue;
      INDIVIDUALINFO *e = &a->e[a->n - 1];
      if (!strcmp(line, "Size")) e->dwOriginalSize = strtoul(v, NULL, 10);
      else if (!strcmp(line, "Packed Size")) e->dwCompressedSize = strtoul(v, NULL, 10);
      else if (!strcmp(line, "CRC")) e->dwCRC = strtoul(v, NULL, 16);
      else if (!strcmp(line, "Modified")) dos_time(v, e);
      else if (!strcmp(line, "Method")) copy_cut(e->szMode, v, 8);
      else if (!strcmp(line, "Attributes")) { v[strcspn(v, " ")] = 0; copy_cut(e->szAttribute, v, 8); }  /* Windows letters, e.g. "A", "D" */
      if (e->dwOriginalSize) e->wRatio = (unsigned long long)e->dwCompressedSize * 1000 / e->dwOriginalSize;
    }
  }
  free(text);
  return a;
}

int SevenZipFindNext(Archive *a, INDIVIDUALINFO *info) {
  while (a->pos < a->n) {
    INDIVIDUALINFO *e = &a->e[a->pos++];
    if (!fnmatch(a->wild, e->szFileName, FNM_CASEFOLD)) { *info = *e; return 0; }
  }
  return -1;
}

/* "*.*" and "" match every name, as on Windows. */
int SevenZipFindFirst(Archive *a, const char *wild, INDIVIDUALINFO *info) {
  free(a->wild);
  a->wild = strdup(!wild || !*wild || !strcmp(wild, "*.*") ? "*" : wild);
  a->pos = 0;
  return SevenZipFindNext(a, info);
}

int SevenZipCloseArchive(Archive *a) {
  if (!a) return -1;
  free(a->e); free(a->wild); free(a);
  return 0;
}
