/* Stand-in for Windows' Kernel32.dll, for what lightboxtool calls: GetPrivateProfileString and
   WritePrivateProfileString (LboxIni), LoadLibrary, GetProcAddress, FreeLibrary,
   DosDateTimeToFileTime and FileTimeToSystemTime (LboxSevenZip), with Windows' behaviour.
   Preloaded with LD_PRELOAD; Mono sends Kernel32.dll imports to symbols already in the process.
   Strings arrive as UTF-8. */
#include <dlfcn.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>

/* ---- INI files ---- */

typedef struct { char *buf; char **line; int n; } Ini;

static void ini_load(Ini *f, const char *path) {
  FILE *fp = fopen(path, "rb");
  long len = 0;
  f->n = 0;
  if (fp) { fseek(fp, 0, SEEK_END); len = ftell(fp); rewind(fp); }
  f->buf = malloc(len + 1);
  f->line = malloc((len + 2) * sizeof(char *));
  if (fp) { len = fread(f->buf, 1, len, fp); fclose(fp); }
  f->buf[len] = 0;
  for (char *p = f->buf; *p;) {
    char *e = strchr(p, '\n');
    f->line[f->n++] = p;
    if (!e) break;
    *e = 0;
    if (e > p && e[-1] == '\r') e[-1] = 0;
    p = e + 1;
  }
}

/* Copies the trimmed text of s..e (exclusive) into out. */
static char *trim(const char *s, const char *e, char *out) {
  while (s < e && isspace((unsigned char)*s)) s++;
  while (e > s && isspace((unsigned char)e[-1])) e--;
  memcpy(out, s, e - s);
  out[e - s] = 0;
  return out;
}

/* Line of the section header, or -1. */
static int find_section(Ini *f, const char *sec) {
  char name[1024];
  for (int i = 0; i < f->n; i++) {
    char *s = f->line[i], *e;
    while (isspace((unsigned char)*s)) s++;
    if (*s == '[' && (e = strchr(s, ']')) && e - s < 1024 && !strcasecmp(trim(s + 1, e, name), sec)) return i;
  }
  return -1;
}

/* End of the section starting at line s (the next header, or the line count). */
static int section_end(Ini *f, int s) {
  int i = s + 1;
  for (; i < f->n; i++) {
    char *p = f->line[i];
    while (isspace((unsigned char)*p)) p++;
    if (*p == '[') break;
  }
  return i;
}

/* Line of the key in section s, or -1. */
static int find_key(Ini *f, int s, const char *key) {
  char name[1024];
  for (int i = s + 1, e = section_end(f, s); i < e; i++) {
    char *eq = strchr(f->line[i], '=');
    if (eq && eq - f->line[i] < 1024 && f->line[i][0] != ';' && !strcasecmp(trim(f->line[i], eq, name), key)) return i;
  }
  return -1;
}

int GetPrivateProfileString(const char *sec, const char *key, const char *def, char *out, int size, const char *path) {
  Ini f;
  int s, k, len;
  const char *v = def ? def : "";
  char *mem = NULL;
  if (size <= 0) return 0;
  ini_load(&f, path);
  if (sec && key && (s = find_section(&f, sec)) >= 0 && (k = find_key(&f, s, key)) >= 0) {
    char *p = strchr(f.line[k], '=') + 1;
    char *val = trim(p, p + strlen(p), mem = malloc(strlen(p) + 1));
    len = strlen(val);
    if (len >= 2 && (val[0] == '"' || val[0] == '\'') && val[len - 1] == val[0]) { val[len - 1] = 0; val++; }
    v = val;
  }
  len = strlen(v);
  if (len > size - 1) {  /* cut to size - 1, not inside a UTF-8 character */
    len = size - 1;
    while (len > 0 && ((unsigned char)v[len] & 0xC0) == 0x80) len--;
  }
  memcpy(out, v, len);
  out[len] = 0;
  free(f.buf); free(f.line); free(mem);
  return len;
}

int WritePrivateProfileString(const char *sec, const char *key, const char *value, const char *path) {
  Ini f;
  int s, k = -1, from = -1, to = -1, after = -1;
  FILE *fp;
  if (!sec) return 0;
  ini_load(&f, path);
  s = find_section(&f, sec);
  if (s >= 0 && !key) { from = s; to = section_end(&f, s); }  /* delete the section */
  else if (s >= 0) {
    k = find_key(&f, s, key);
    if (k >= 0 && !value) { from = k; to = k + 1; }  /* delete the key */
    if (k < 0) {  /* new key after the section's last non-blank line */
      after = section_end(&f, s) - 1;
      while (after > s && !f.line[after][strspn(f.line[after], " \t\r")]) after--;
    }
  }
  if ((from < 0 && (!key || !value)) || !(fp = fopen(path, "wb"))) {  /* nothing to delete, or no file */
    free(f.buf); free(f.line);
    return from < 0 && (!key || !value);
  }
  for (int i = 0; i < f.n; i++) {
    if (i >= from && i < to) continue;
    if (i == k && value) fprintf(fp, "%s=%s\n", key, value);
    else fprintf(fp, "%s\n", f.line[i]);
    if (i == after && value) fprintf(fp, "%s=%s\n", key, value);
  }
  if (s < 0 && key && value) fprintf(fp, "[%s]\n%s=%s\n", sec, key, value);
  fclose(fp);
  free(f.buf); free(f.line);
  return 1;
}

/* ---- modules ---- */

void *LoadLibrary(const char *name) { return dlopen(name, RTLD_NOW); }
void *GetProcAddress(void *h, const char *name) { return dlsym(h, name); }
int FreeLibrary(void *h) { return h && dlclose(h) == 0; }

/* ---- times: FILETIME counts 100 ns since 1601-01-01 ---- */

typedef struct { unsigned int lo, hi; } FILETIME;
typedef struct { unsigned short year, month, dow, day, hour, minute, second, ms; } SYSTEMTIME;

/* Days since 1601-01-01 of a proleptic Gregorian date. */
static long days_from_civil(long y, int m, int d) {
  y -= m <= 2;
  long era = y / 400, yoe = y - era * 400;
  long doy = (153 * (m + (m > 2 ? -3 : 9)) + 2) / 5 + d - 1;
  return era * 146097 + yoe * 365 + yoe / 4 - yoe / 100 + doy - 584694;  /* 584694: 1601-01-01 from 0000-03-01 */
}

int DosDateTimeToFileTime(unsigned short date, unsigned short time, FILETIME *ft) {
  int d = date & 31, m = (date >> 5) & 15, y = 1980 + (date >> 9);
  int h = time >> 11, mi = (time >> 5) & 63, s = (time & 31) * 2;
  if (!d || !m || m > 12 || h > 23 || mi > 59 || s > 59) return 0;
  unsigned long long t = ((unsigned long long)days_from_civil(y, m, d) * 86400 + h * 3600 + mi * 60 + s) * 10000000ULL;
  ft->lo = (unsigned int)t;
  ft->hi = (unsigned int)(t >> 32);
  return 1;
}

int FileTimeToSystemTime(const FILETIME *ft, SYSTEMTIME *st) {
  unsigned long long t = ((unsigned long long)ft->hi << 32) | ft->lo;
  if (t >> 63) return 0;
  long days = t / 864000000000ULL;
  long rest = t % 864000000000ULL / 10000;  /* milliseconds in the day */
  st->dow = (days + 1) % 7;  /* 1601-01-01 was a Monday */
  long z = days + 584694, era = z / 146097, doe = z - era * 146097;  /* civil_from_days */
  long yoe = (doe - doe / 1460 + doe / 36524 - doe / 146096) / 365;
  long doy = doe - (365 * yoe + yoe / 4 - yoe / 100), mp = (5 * doy + 2) / 153;
  st->day = doy - (153 * mp + 2) / 5 + 1;
  st->month = mp < 10 ? mp + 3 : mp - 9;
  st->year = yoe + era * 400 + (st->month <= 2);
  st->hour = rest / 3600000;
  st->minute = rest / 60000 % 60;
  st->second = rest / 1000 % 60;
  st->ms = rest % 1000;
  return 1;
}
