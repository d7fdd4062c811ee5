/* Stand-in for Oracle's client library (OCI, libclntsh.so), for the calls Mono's
   System.Data.OracleClient makes. Client and server in one: Server= names a SQLite database file,
   SQL runs on SQLite, Oracle's catalog views are TEMP views over SQLite's own catalog, and a
   minimal PL/SQL interpreter runs BEGIN ... END; blocks (DBMS_OUTPUT, NULL, SQL with :binds,
   procedures made with CREATE PROCEDURE, whose source is kept in the table oci_source). */
#define _GNU_SOURCE
#include <ctype.h>
#include <sqlite3.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef struct { char name[64], *in, *val; int sz; short *ind; } Bind;
typedef struct { char *val; int sz, dty; short *ind; uint16_t *len; } Def;
typedef struct { char name[128]; int t; } Par;
typedef struct H H;
struct H {
  int type, code; char msg[1024];            /* error handle: last error */
  sqlite3 *db; char **out; int nout, rd, en; /* server: database, DBMS_OUTPUT lines */
  H *srv; char user[128];                    /* service; session */
  char *sql; int kind, ncol, rows, rc; sqlite3_stmt *st; Bind b[32]; int nb; Def *d; Par *p;
};

static int err(H *e, int code, const char *f, ...) {
  va_list a; va_start(a, f);
  int n = snprintf(e->msg, sizeof e->msg, "ORA-%05d: ", code);
  vsnprintf(e->msg + n, sizeof e->msg - n, f, a); va_end(a);
  e->code = code; return -1;
}
#define pls(e, ...) err(e, 6550, __VA_ARGS__)
static int sqlerr(H *e, sqlite3 *db) {
  const char *m = sqlite3_errmsg(db);
  int c = strstr(m, "no such table") ? 942 : strstr(m, "no such column") ? 904 : strstr(m, "UNIQUE") ? 1 : strstr(m, "syntax") ? 900 : 604;
  return err(e, c, "%s (%s)", c == 942 ? "table or view does not exist" : c == 904 ? "invalid identifier" : c == 1 ? "unique constraint violated" : c == 900 ? "invalid SQL statement" : "error occurred at recursive SQL level 1", m);
}

/* words and pieces of SQL and PL/SQL text */
static char *ws(char *p) { while (isspace((unsigned char)*p)) p++; return p; }
static int idc(int c) { return isalnum(c) || c == '_' || c == '$' || c == '#'; }
static int kw(char **pp, const char *w) {
  char *p = ws(*pp); size_t n = strlen(w);
  if (strncasecmp(p, w, n) || idc((unsigned char)p[n])) return 0;
  *pp = p + n; return 1;
}
static int ident(char **pp, char *o) {
  char *p = ws(*pp); int n = 0;
  while (idc((unsigned char)p[n])) n++;
  if (!n || isdigit((unsigned char)*p) || n > 63) return 0;
  snprintf(o, 64, "%.*s", n, p); *pp = p + n; return 1;
}
static void upper(char *s) { for (; *s; s++) *s = toupper((unsigned char)*s); }
static int cut(char **pp, int sep, char **part) { /* splits at a top-level sep, in place */
  char *p = *pp, q = 0; int d = 0; *part = p;
  for (; *p; p++)
    if (q) { if (*p == q) q = 0; }
    else if (*p == '\'' || *p == '"') q = *p;
    else if (*p == sep && !d) { *p = 0; *pp = p + 1; return 1; }
    else if (*p == '(') d++; else if (*p == ')') d--;
  *pp = p; return 0;
}
static int args(char **pp, char **nm, char **ex, int max) { /* "(a, name=>b)"; -1 on error */
  char *p = ws(*pp), *in, *a, *r, id[64]; int n = 0;
  if (*p != '(') return 0;
  p++;
  if (!cut(&p, ')', &in)) return -1;
  *pp = p;
  if (!*ws(in)) return 0;
  for (int more = 1; more && n < max; n++) {
    more = cut(&in, ',', &a); r = a; nm[n] = NULL; ex[n] = a;
    if (ident(&r, id) && (r = ws(r))[0] == '=' && r[1] == '>') { nm[n] = a = ws(a); a[strlen(id)] = 0; ex[n] = r + 2; }
  }
  return n;
}
static Bind *find(Bind *v, int nv, const char *n) {
  for (int i = 0; i < nv; i++) if (!strcasecmp(v[i].name, n)) return &v[i];
  return NULL;
}
static Bind *var(Bind *v, int nv, char *x) {
  char id[64]; x = ws(x);
  if (*x == ':') x++;
  return ident(&x, id) && !*ws(x) ? find(v, nv, id) : NULL;
}
static void put(Bind *b, const char *t) {
  if (b->ind) *b->ind = t ? 0 : -1;
  if (t && b->val && b->sz > 0) snprintf(b->val, b->sz, "%s", t);
}

/* character sets: the client's charset is UTF-8, .NET's strings are UTF-16 */
int OCICharSetToUnicode(void *env, uint16_t *d, size_t dl, const unsigned char *s, size_t sl, size_t *rs) {
  size_t i = 0, k = 0;
  while (i < sl && s[i]) {
    unsigned c = s[i++], x = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
    if (x) c &= 0x3F >> x;
    while (x-- && i < sl) c = c << 6 | (s[i++] & 0x3F);
    if (c >= 0x10000) {
      if (d && k + 1 < dl) d[k] = 0xD800 + ((c - 0x10000) >> 10), d[k + 1] = 0xDC00 + (c & 0x3FF);
      k += 2;
    } else { if (d && k < dl) d[k] = c; k++; }
  }
  if (d) { if (k > dl) k = dl; d[k] = 0; }
  *rs = k; return 0;
}
int OCIUnicodeToCharSet(void *env, unsigned char *d, size_t dl, const uint16_t *s, size_t sl, size_t *rs) {
  size_t k = 0;
  for (size_t i = 0; i < sl; i++) {
    unsigned c = s[i], n;
    if (c >= 0xD800 && c < 0xDC00 && i + 1 < sl) c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
    n = c < 0x80 ? 1 : c < 0x800 ? 2 : c < 0x10000 ? 3 : 4;
    if (d && k + n <= dl) {
      d[k] = n == 1 ? c : ((0xFF00 >> n) & 0xFF) | c >> 6 * (n - 1);
      for (unsigned j = 1; j < n; j++) d[k + j] = 0x80 | (c >> 6 * (n - 1 - j) & 0x3F);
    }
    k += n;
  }
  *rs = k; return 0;
}
int OCINlsGetInfo(void *h, H *e, char *buf, unsigned len, uint16_t item) {
  snprintf(buf, len, "%s", item == 45 || item == 87 ? "." : ","); return 0;
}

/* handles, attributes, errors */
int OCIEnvCreate(H **env, unsigned mode, void *c, void *m, void *r, void *f, int x, void **u) {
  *env = calloc(1, sizeof(H)); (*env)->type = 1; return 0;
}
int OCIHandleAlloc(void *parent, H **h, unsigned type, int x, void **u) {
  *h = calloc(1, sizeof(H)); (*h)->type = type; return 0;
}
int OCIHandleFree(H *h, unsigned type) {
  if (type == 5 || type == 6) return 0; /* binds and defines live in their statement */
  if (type == 4) {
    sqlite3_finalize(h->st);
    for (int i = 0; i < h->nb; i++) sqlite3_free(h->b[i].in);
    free(h->p); free(h->d); free(h->sql);
  }
  if (type == 8) {
    sqlite3_close_v2(h->db);
    while (h->rd < h->nout) sqlite3_free(h->out[h->rd++]);
    free(h->out);
  }
  free(h); return 0;
}
int OCIDescriptorFree(void *h, unsigned type) { return 0; } /* column parameters live in their statement */
int OCIErrorGet(H *h, unsigned rec, void *state, int *code, char *buf, unsigned sz, unsigned type) {
  if (rec != 1 || !h->code) return 100;
  *code = h->code; snprintf(buf, sz, "%s", h->msg); return 0;
}
int OCIAttrSet(H *h, unsigned type, void *v, unsigned sz, unsigned at, H *e) {
  if (type == 3 && at == 6) h->srv = v;
  if (type == 9 && at == 0x16) snprintf(h->user, sizeof h->user, "%s", (char *)v);
  return 0;
}
int OCIAttrGet(void *h, unsigned type, void *a, unsigned *sz, unsigned at, H *e) {
  if (type == 0x35) { /* column parameter: name, type, size, precision, scale, nullability */
    Par *p = h;
    if (at == 4) { *(char **)a = p->name; if (sz) *sz = strlen(p->name); }
    if (at == 1) *(uint16_t *)a = p->t == 12 ? 7 : p->t == 2 ? 40 : 4000;
    if (at == 2) *(uint16_t *)a = p->t;
    if (at == 5 || at == 6) *(char *)a = 0;
    if (at == 7) *(int *)a = 1;
  } else if (type == 4) {
    H *s = h;
    if (at == 0x18) *(uint16_t *)a = s->kind;
    if (at == 9) *(int *)a = s->rows;
    if (at == 0x12) *(int *)a = s->ncol;
  }
  return 0;
}

/* server and session: the SQLite file and Oracle's catalog over it */
int OCIServerAttach(H *srv, H *e, const char *link, unsigned len, unsigned mode) {
  if (sqlite3_open_v2(link, &srv->db, SQLITE_OPEN_READWRITE, NULL)) {
    sqlite3_close(srv->db); srv->db = NULL;
    return err(e, 12154, "TNS:could not resolve the connect identifier specified");
  }
  sqlite3_busy_timeout(srv->db, 5000); return 0;
}
int OCIServerDetach(H *srv, H *e, unsigned mode) { sqlite3_close_v2(srv->db); srv->db = NULL; return 0; }
#define OBJ " FROM main.sqlite_master WHERE name NOT LIKE 'sqlite%%' AND name<>'oci_source'"
int OCISessionBegin(H *svc, H *e, H *ses, unsigned cred, unsigned mode) {
  char *q = sqlite3_mprintf("PRAGMA journal_mode=WAL;"
    "CREATE TABLE IF NOT EXISTS oci_source(name TEXT,type TEXT,line INTEGER,text TEXT);"
    "CREATE TEMP VIEW USER_TABLES AS SELECT upper(name) TABLE_NAME,'USERS' TABLESPACE_NAME,'VALID' STATUS" OBJ " AND type='table';"
    "CREATE TEMP VIEW USER_VIEWS AS SELECT upper(name) VIEW_NAME,length(sql) TEXT_LENGTH,sql TEXT" OBJ " AND type='view';"
    "CREATE TEMP VIEW USER_TAB_COLUMNS AS SELECT upper(m.name) TABLE_NAME,upper(c.name) COLUMN_NAME,"
    "upper(trim(substr(c.type,1,instr(c.type||'(','(')-1))) DATA_TYPE,CAST(substr(c.type,instr(c.type,'(')+1) AS INTEGER) DATA_LENGTH,"
    "CASE c.\"notnull\" WHEN 0 THEN 'Y' ELSE 'N' END NULLABLE,c.cid+1 COLUMN_ID,c.dflt_value DATA_DEFAULT"
    " FROM main.sqlite_master m JOIN pragma_table_info(m.name) c WHERE m.type IN('table','view') AND m.name NOT LIKE 'sqlite%%' AND m.name<>'oci_source';"
    "CREATE TEMP VIEW USER_TAB_COMMENTS AS SELECT upper(name) TABLE_NAME,upper(type) TABLE_TYPE,NULL COMMENTS" OBJ " AND type IN('table','view');"
    "CREATE TEMP VIEW USER_OBJECTS AS SELECT upper(name) OBJECT_NAME,upper(type) OBJECT_TYPE,'VALID' STATUS" OBJ
    " UNION ALL SELECT DISTINCT name,type,'VALID' FROM oci_source;"
    "CREATE TEMP VIEW USER_SEQUENCES AS SELECT NULL SEQUENCE_NAME,NULL MIN_VALUE,NULL MAX_VALUE,NULL INCREMENT_BY,NULL LAST_NUMBER WHERE 0;"
    "CREATE TEMP VIEW USER_SYNONYMS AS SELECT NULL SYNONYM_NAME,NULL TABLE_OWNER,NULL TABLE_NAME,NULL DB_LINK WHERE 0;"
    "CREATE TEMP VIEW ALL_DIRECTORIES AS SELECT NULL OWNER,NULL DIRECTORY_NAME,NULL DIRECTORY_PATH WHERE 0;"
    "CREATE TEMP VIEW DBA_USERS AS SELECT upper(%Q) USERNAME,1 USER_ID,'OPEN' ACCOUNT_STATUS,'USERS' DEFAULT_TABLESPACE;"
    "CREATE TEMP VIEW USER_SOURCE AS SELECT name NAME,type TYPE,line LINE,text TEXT FROM oci_source;", ses->user);
  int r = sqlite3_exec(svc->srv->db, q, 0, 0, 0) ? sqlerr(e, svc->srv->db) : 0;
  sqlite3_free(q); return r;
}
int OCISessionEnd(H *svc, H *e, H *ses, unsigned mode) { return 0; }
static int tx(H *svc, H *e, int begin, const char *sql) {
  sqlite3 *db = svc->srv->db;
  return sqlite3_get_autocommit(db) == begin && sqlite3_exec(db, sql, 0, 0, 0) ? sqlerr(e, db) : 0;
}
int OCITransStart(H *svc, H *e, unsigned t, unsigned f) { return tx(svc, e, 1, "BEGIN"); }
int OCITransCommit(H *svc, H *e, unsigned f) { return tx(svc, e, 0, "COMMIT"); }
int OCITransRollback(H *svc, H *e, unsigned f) { return tx(svc, e, 0, "ROLLBACK"); }

/* statements */
static int prep(H *e, sqlite3 *db, const char *sql, Bind *v, int nv, sqlite3_stmt **st) {
  const char *tail;
  if (sqlite3_prepare_v2(db, sql, -1, st, &tail)) return sqlerr(e, db);
  if (*ws((char *)tail)) { sqlite3_finalize(*st); *st = NULL; return err(e, 911, "invalid character"); }
  for (int i = 1; i <= sqlite3_bind_parameter_count(*st); i++) {
    const char *n = sqlite3_bind_parameter_name(*st, i);
    Bind *b = n ? find(v, nv, n + 1) : NULL;
    if (!b) { sqlite3_finalize(*st); *st = NULL; return err(e, 1008, "not all variables bound"); }
    if (b->in) sqlite3_bind_text(*st, i, b->in, -1, SQLITE_TRANSIENT);
  }
  return 0;
}
static int run(H *e, sqlite3 *db, const char *sql, Bind *v, int nv) {
  sqlite3_stmt *st; int rc;
  if (prep(e, db, sql, v, nv, &st)) return -1;
  while ((rc = sqlite3_step(st)) == SQLITE_ROW) ;
  rc = rc == SQLITE_DONE ? 0 : sqlerr(e, db);
  sqlite3_finalize(st); return rc;
}
int OCIStmtPrepare(H *s, H *e, const char *t, unsigned len, unsigned lang, unsigned mode) {
  static const char *k[] = {"SELECT", "UPDATE", "DELETE", "INSERT", "CREATE", "DROP", "ALTER", "BEGIN", "DECLARE", "WITH"};
  char *p;
  free(s->sql); p = s->sql = strndup(t, len); s->kind = 0;
  while (*(p = ws(p)) == '(') p++;
  for (int i = 0; i < 10; i++) if (kw(&p, k[i])) s->kind = i == 9 ? 1 : i + 1;
  return 0;
}
int OCIBindByName(H *s, Bind **bp, H *e, const char *name, int nl, unsigned char *v, int sz, uint16_t dty,
                  short *ind, void *al, void *rc, unsigned ma, void *cu, unsigned mode) {
  if (*name == ':') name++;
  size_t l = strlen(name); const char *q = s->sql;
  while ((q = strchr(q, ':')) && (strncasecmp(++q, name, l) || isalnum((unsigned char)q[l]) || q[l] == '_'));
  if (!q) return err(e, 1036, "illegal variable name/number"); /* no :name in the statement */
  Bind *b = find(s->b, s->nb, name);
  if (!b) {
    if (s->nb == 32) return err(e, 1036, "illegal variable name/number");
    b = &s->b[s->nb++]; snprintf(b->name, sizeof b->name, "%s", name);
  }
  b->val = (char *)v; b->sz = sz; b->ind = ind; sqlite3_free(b->in); b->in = NULL;
  if (sz > 0 && !(ind && *ind == -1))
    b->in = dty == 12 ? sqlite3_mprintf("%04d-%02d-%02d %02d:%02d:%02d", (v[0] - 100) * 100 + v[1] - 100, v[2], v[3], v[4] - 1, v[5] - 1, v[6] - 1)
                      : sqlite3_mprintf("%.*s", sz, v);
  *bp = b; return 0;
}
int OCIDefineByPos(H *s, Def **dp, H *e, unsigned pos, char *v, int sz, unsigned dty, short *ind, uint16_t *len, void *rc, unsigned mode) {
  if (pos < 1 || pos > (unsigned)s->ncol) return err(e, 1007, "variable not in select list");
  Def *d = *dp = &s->d[pos - 1];
  d->val = v; d->sz = sz; d->dty = dty; d->ind = ind; d->len = len; return 0;
}
int OCIParamGet(H *s, unsigned type, H *e, Par **p, unsigned pos) {
  if (pos < 1 || pos > (unsigned)s->ncol) return err(e, 24334, "no descriptor for this position");
  *p = &s->p[pos - 1]; return 0;
}
static int query(H *s, H *e, sqlite3 *db) { /* runs to the first row; column types come from the declarations or that row */
  sqlite3_finalize(s->st); free(s->p); free(s->d); s->p = NULL; s->d = NULL; s->ncol = 0;
  if (prep(e, db, s->sql, s->b, s->nb, &s->st)) return -1;
  s->rc = sqlite3_step(s->st);
  if (s->rc != SQLITE_ROW && s->rc != SQLITE_DONE) { int r = sqlerr(e, db); sqlite3_finalize(s->st); s->st = NULL; return r; }
  int n = s->ncol = sqlite3_column_count(s->st);
  s->p = calloc(n + 1, sizeof(Par)); s->d = calloc(n + 1, sizeof(Def));
  for (int i = 0; i < n; i++) {
    char t[64] = ""; const char *dt = sqlite3_column_decltype(s->st, i);
    int ct = s->rc == SQLITE_ROW ? sqlite3_column_type(s->st, i) : SQLITE_TEXT;
    snprintf(s->p[i].name, sizeof s->p[i].name, "%s", sqlite3_column_name(s->st, i)); upper(s->p[i].name);
    if (dt) { snprintf(t, sizeof t, "%s", dt); upper(t); }
    s->p[i].t = strstr(t, "DATE") ? 12 : (strstr(t, "INT") || strstr(t, "NUM") || strstr(t, "DEC") || strstr(t, "REAL") || strstr(t, "FLOA") || strstr(t, "DOUB")
                || (!dt && (ct == SQLITE_INTEGER || ct == SQLITE_FLOAT))) ? 2 : 1;
  }
  return 0;
}
int OCIStmtFetch(H *s, H *e, unsigned n, uint16_t orient, unsigned mode) {
  if (!s->st) return 100;
  if (!s->rc) s->rc = sqlite3_step(s->st);
  if (s->rc == SQLITE_DONE) return 100;
  if (s->rc != SQLITE_ROW) return sqlerr(e, sqlite3_db_handle(s->st));
  for (int i = 0; i < s->ncol; i++) {
    Def *d = &s->d[i]; short ind = -1; int len = 0;
    if (!d->val) continue;
    if (sqlite3_column_type(s->st, i) != SQLITE_NULL) {
      const char *t = (const char *)sqlite3_column_text(s->st, i); char num[64];
      if (d->dty == 12) {
        int Y, M, D, h = 0, mi = 0, sec = 0; unsigned char *b = (unsigned char *)d->val;
        if (sscanf(t, "%d-%d-%d%*c%d:%d:%d", &Y, &M, &D, &h, &mi, &sec) >= 3)
          b[0] = Y / 100 + 100, b[1] = Y % 100 + 100, b[2] = M, b[3] = D, b[4] = h + 1, b[5] = mi + 1, b[6] = sec + 1, ind = 0, len = 7;
      } else {
        if (s->p[i].t == 2 && strchr(t, 'e')) snprintf(num, sizeof num, "%.6f", sqlite3_column_double(s->st, i)), t = num;
        len = strlen(t); if (len > d->sz) len = d->sz;
        memcpy(d->val, t, len); ind = 0;
      }
    }
    if (d->ind) *d->ind = ind;
    if (d->len) *d->len = len;
  }
  s->rc = 0; return 0;
}

/* PL/SQL: blocks of NULL, DBMS_OUTPUT calls, SQL and calls of stored procedures */
static int block(H *e, H *sv, char *p, Bind *v, int nv);
static char *eval(H *e, char *p, Bind *v, int nv) { /* 'literal' | number | :bind | parameter, joined by || */
  sqlite3_str *o = sqlite3_str_new(NULL); char id[64], *q, *t;
  for (;;) {
    p = ws(p);
    if (*p == '\'') {
      for (p++; *p && (*p != '\'' || p[1] == '\''); p++) { if (*p == '\'') p++; sqlite3_str_appendchar(o, 1, *p); }
      if (*p++ != '\'') break;
    } else if (isdigit((unsigned char)*p) || *p == '-' || *p == '.') {
      for (q = p; isdigit((unsigned char)*p) || *p == '.' || *p == '-'; p++) ;
      sqlite3_str_append(o, q, p - q);
    } else {
      q = *p == ':' ? p + 1 : p;
      if (!ident(&q, id)) break;
      if (strcasecmp(id, "NULL") || *p == ':') {
        Bind *b = find(v, nv, id);
        if (!b) { sqlite3_free(sqlite3_str_finish(o)); pls(e, "PLS-00201: identifier '%s' must be declared", id); return NULL; }
        if (b->in) sqlite3_str_appendall(o, b->in);
      }
      p = q;
    }
    p = ws(p);
    if (!*p) return (t = sqlite3_str_finish(o)) ? t : sqlite3_mprintf("");
    if (p[0] != '|' || p[1] != '|') break;
    p += 2;
  }
  sqlite3_free(sqlite3_str_finish(o));
  pls(e, "PLS-00103: Encountered the symbol \"%.20s\"", *p ? p : "end-of-file"); return NULL;
}
static int dbms(H *e, H *sv, char *p, Bind *v, int nv) {
  char *nm[4], *a[4], *t; Bind *l, *st;
  if (kw(&p, "ENABLE")) { sv->en = 1; return 0; }
  if (kw(&p, "PUT_LINE")) {
    if (args(&p, nm, a, 4) != 1 || *ws(p)) return pls(e, "PLS-00306: wrong number or types of arguments in call to 'PUT_LINE'");
    if (!(t = eval(e, a[0], v, nv))) return -1;
    if (!sv->en) { sqlite3_free(t); return 0; }
    sv->out = realloc(sv->out, (sv->nout + 1) * sizeof(char *)); sv->out[sv->nout++] = t; return 0;
  }
  if (kw(&p, "GET_LINE")) {
    if (args(&p, nm, a, 4) != 2 || *ws(p)) return pls(e, "PLS-00306: wrong number or types of arguments in call to 'GET_LINE'");
    if (!(l = var(v, nv, a[0])) || !(st = var(v, nv, a[1]))) return pls(e, "PLS-00363: expression cannot be used as an assignment target");
    if (sv->rd < sv->nout) { put(l, sv->out[sv->rd]); sqlite3_free(sv->out[sv->rd++]); put(st, "0"); }
    else { put(l, NULL); put(st, "1"); sv->rd = sv->nout = 0; }
    return 0;
  }
  return pls(e, "PLS-00302: component '%.30s' must be declared", ws(p));
}
static int call(H *e, H *sv, char *name, char *p, Bind *v, int nv) { /* NAME(args): a procedure from oci_source */
  char *nm[16], *a[16], *fn[16], *fa[16], id[64], *q, *t = NULL; Bind f[16]; sqlite3_stmt *st; int n, nf = 0, r;
  if ((n = args(&p, nm, a, 16)) < 0 || *ws(p)) return pls(e, "PLS-00103: Encountered the symbol \"%.20s\"", *ws(p) ? ws(p) : "end-of-file");
  sqlite3_prepare_v2(sv->db, "SELECT group_concat(text,'') FROM (SELECT text FROM oci_source WHERE name=upper(?) AND type='PROCEDURE' ORDER BY line)", -1, &st, NULL);
  sqlite3_bind_text(st, 1, name, -1, SQLITE_STATIC);
  if (sqlite3_step(st) == SQLITE_ROW && sqlite3_column_text(st, 0)) t = strdup((const char *)sqlite3_column_text(st, 0));
  sqlite3_finalize(st);
  if (!t) return pls(e, "PLS-00201: identifier '%s' must be declared", name);
  memset(f, 0, sizeof f); q = t; kw(&q, "PROCEDURE"); ident(&q, id);
  if ((r = nf = args(&q, fn, fa, 16)) < 0 || !(kw(&q, "IS") || kw(&q, "AS"))) r = pls(e, "PLS-00905: object %s is invalid", name);
  for (int i = 0; i < nf; i++) { char *x = fa[i]; ident(&x, f[i].name); }
  for (int i = 0; r >= 0 && i < n; i++) {
    Bind *b = nm[i] ? find(f, nf, nm[i]) : i < nf ? &f[i] : NULL;
    if (!b) r = pls(e, "PLS-00306: wrong number or types of arguments in call to '%s'", name);
    else if (!(b->in = eval(e, a[i], v, nv))) r = -1;
  }
  if (r >= 0) r = block(e, sv, q, f, nf);
  for (int i = 0; i < nf; i++) sqlite3_free(f[i].in);
  free(t); return r;
}
static int stmt(H *e, H *sv, char *s, Bind *v, int nv) {
  char *p = s, id[64];
  if (!*ws(s) || (kw(&p, "NULL") && !*ws(p))) return 0;
  if (p = s, kw(&p, "DBMS_OUTPUT")) return *p == '.' ? dbms(e, sv, p + 1, v, nv) : pls(e, "PLS-00103: Encountered the symbol \"%.20s\"", p);
  if (p = s, kw(&p, "INSERT") || kw(&p, "UPDATE") || kw(&p, "DELETE") || kw(&p, "MERGE")) return run(e, sv->db, s, v, nv);
  if (p = s, !ident(&p, id)) return pls(e, "PLS-00103: Encountered the symbol \"%.20s\"", ws(s));
  return call(e, sv, id, p, v, nv);
}
static int block(H *e, H *sv, char *p, Bind *v, int nv) {
  char *s, id[64];
  if (!kw(&p, "BEGIN")) return pls(e, "PLS-00103: Encountered the symbol \"%.20s\" when expecting BEGIN", ws(p));
  for (;;) {
    int more = cut(&p, ';', &s); char *t = s;
    if (kw(&t, "END")) {
      ident(&t, id);
      return more && !*ws(t) && !*ws(p) ? 0 : pls(e, "PLS-00103: Encountered the symbol \"%.20s\"", more ? ws(p) : "end-of-file");
    }
    if (!more) return pls(e, "PLS-00103: Encountered the symbol \"end-of-file\"");
    if (stmt(e, sv, s, v, nv)) return -1;
  }
}
static int create(H *e, sqlite3 *db, char *q, const char *type) { /* CREATE PROCEDURE/FUNCTION: source into oci_source */
  char *p = q, id[64], *nl; sqlite3_stmt *st; int r;
  kw(&p, type);
  if (!ident(&p, id)) return pls(e, "PLS-00103: Encountered the symbol \"%.20s\"", ws(p));
  upper(id);
  sqlite3_prepare_v2(db, "INSERT INTO oci_source VALUES(?,?,?,?)", -1, &st, NULL);
  r = run(e, db, "DELETE FROM oci_source WHERE name=:n", &(Bind){.name = "n", .in = id}, 1);
  for (int line = 1; !r && *q; line++, q = nl) {
    nl = strchr(q, '\n'); nl = nl ? nl + 1 : q + strlen(q);
    sqlite3_bind_text(st, 1, id, -1, SQLITE_STATIC); sqlite3_bind_text(st, 2, type, -1, SQLITE_STATIC);
    sqlite3_bind_int(st, 3, line); sqlite3_bind_text(st, 4, q, nl - q, SQLITE_STATIC);
    r = sqlite3_step(st) == SQLITE_DONE ? 0 : sqlerr(e, db); sqlite3_reset(st);
  }
  sqlite3_finalize(st); return r;
}
int OCIStmtExecute(H *svc, H *s, H *e, unsigned iters, unsigned off, void *si, void *so, unsigned mode) {
  H *sv = svc->srv; sqlite3 *db = sv->db; char *p = s->sql, *q; int r;
  s->rows = 0;
  if (s->kind == 1) return query(s, e, db);
  sqlite3_exec(db, "SAVEPOINT oci", 0, 0, 0); /* Oracle undoes a failed statement or block as a whole */
  if (s->kind == 8 || s->kind == 9) { char *t = strdup(s->sql); r = block(e, sv, t, s->b, s->nb); free(t); }
  else if (kw(&p, "CREATE") && (!kw(&p, "OR") || kw(&p, "REPLACE")) && (q = ws(p), kw(&p, "PROCEDURE") || kw(&p, "FUNCTION")))
    r = create(e, db, q, toupper((unsigned char)*q) == 'P' ? "PROCEDURE" : "FUNCTION");
  else if (!(r = run(e, db, s->sql, s->b, s->nb)) && s->kind >= 2 && s->kind <= 4) s->rows = sqlite3_changes(db);
  if (r) sqlite3_exec(db, "ROLLBACK TO oci", 0, 0, 0);
  sqlite3_exec(db, "RELEASE oci", 0, 0, 0);
  return r;
}
