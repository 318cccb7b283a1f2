/* Stand-in for Windows' netapi32.dll, serving one computer from a folder of text files.
 * It is not Windows and not its Server service: it only lets the library's calls run on Linux.
 * The folder is $NETAPI32_STATE, else netapi32-state in the current directory. It holds four
 * UTF-8 files, one entry a line, fields separated by tabs; a missing file is an empty list:
 *   servers:  domain, name, platform id, major, minor, type bits, comment
 *   shares:   name, type, remark, permissions, max uses, current uses, path, password
 *   sessions: client, user, seconds active, seconds idle, user flags, client type, transport
 *   files:    id, permissions, locks, path, user
 * Every call reads the files afresh and every change rewrites them. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/stat.h>
#include <unistd.h>

typedef uint16_t wchar;

enum {
    ERROR_BAD_NETPATH = 53, ERROR_INVALID_NAME = 123, ERROR_INVALID_LEVEL = 124,
    NERR_UnknownDevDir = 2116, NERR_DuplicateShare = 2118, NERR_NetNameNotFound = 2310,
    NERR_ClientNameNotFound = 2312, NERR_FileIdNotFound = 2314
};

typedef struct {
    uint32_t platform_id; wchar *name; uint32_t version_major, version_minor, type; wchar *comment;
} SERVER_INFO_101;

typedef struct {
    wchar *netname; uint32_t type; wchar *remark; uint32_t permissions, max_uses, current_uses;
    wchar *path, *passwd;
} SHARE_INFO_2;

typedef struct {
    wchar *cname, *username; uint32_t num_opens, time, idle_time, user_flags;
    wchar *cltype_name, *transport;
} SESSION_INFO_502;

typedef struct { uint32_t id, permission, num_locks; char *pathname, *username; } FILE_INFO_3;

#define FIELDS 8
typedef struct { char *f[FIELDS]; int gone; } row;
typedef struct { row *r; int n; } table;

static const char *state_dir(void)
{
    const char *d = getenv("NETAPI32_STATE");
    return d && *d ? d : "netapi32-state";
}

static table load(const char *name)
{
    table t = {0};
    char path[4096], line[8192];
    snprintf(path, sizeof path, "%s/%s", state_dir(), name);
    FILE *fp = fopen(path, "r");
    if (!fp) return t;
    while (fgets(line, sizeof line, fp)) {
        line[strcspn(line, "\r\n")] = 0;
        if (!*line) continue;
        t.r = realloc(t.r, (t.n + 1) * sizeof(row));
        row *r = &t.r[t.n++];
        char *s = line;
        r->gone = 0;
        for (int i = 0; i < FIELDS; i++) {
            size_t k = strcspn(s, "\t");
            r->f[i] = strndup(s, k);
            s += k;
            if (*s) s++;
        }
    }
    fclose(fp);
    return t;
}

static void save(const char *name, table *t, int fields)
{
    char path[4096];
    mkdir(state_dir(), 0777);
    snprintf(path, sizeof path, "%s/%s", state_dir(), name);
    FILE *fp = fopen(path, "w");
    if (!fp) return;
    for (int i = 0; i < t->n; i++) {
        if (t->r[i].gone) continue;
        for (int j = 0; j < fields; j++) fprintf(fp, j ? "\t%s" : "%s", t->r[i].f[j]);
        fputc('\n', fp);
    }
    fclose(fp);
}

static void drop(table *t)
{
    for (int i = 0; i < t->n; i++)
        for (int j = 0; j < FIELDS; j++) free(t->r[i].f[j]);
    free(t->r);
}

/* A number field: decimal, or hexadecimal after 0x. */
static uint32_t num(const char *s)
{
    return (uint32_t)strtoul(s, NULL, s[0] == '0' && (s[1] == 'x' || s[1] == 'X') ? 16 : 10);
}

static char *to_utf8(const wchar *w)
{
    if (!w) return NULL;
    size_t n = 0;
    while (w[n]) n++;
    unsigned char *o = malloc(n * 3 + 1), *p = o;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = w[i];
        if (c >= 0xD800 && c < 0xDC00 && w[i + 1] >= 0xDC00 && w[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (w[++i] - 0xDC00);
        if (c < 0x80) *p++ = c;
        else if (c < 0x800) { *p++ = 0xC0 | c >> 6; *p++ = 0x80 | (c & 63); }
        else if (c < 0x10000) { *p++ = 0xE0 | c >> 12; *p++ = 0x80 | (c >> 6 & 63); *p++ = 0x80 | (c & 63); }
        else {
            *p++ = 0xF0 | c >> 18; *p++ = 0x80 | (c >> 12 & 63);
            *p++ = 0x80 | (c >> 6 & 63); *p++ = 0x80 | (c & 63);
        }
    }
    *p = 0;
    return (char *)o;
}

/* One buffer for an Enum call: the array first, then its strings. Each UTF-8 byte becomes at
 * most one UTF-16 unit, so twice the bytes of every field (and its NUL) is always room enough. */
typedef struct { char *buf; size_t at; } buffer;

static buffer start(table *t, size_t entry)
{
    size_t room = t->n * entry;
    for (int i = 0; i < t->n; i++)
        for (int j = 0; j < FIELDS; j++) room += 2 * (strlen(t->r[i].f[j]) + 1);
    buffer b = { malloc(room ? room : 1), t->n * entry };
    return b;
}

static wchar *put16(buffer *b, const char *text)
{
    const unsigned char *s = (const unsigned char *)text;
    wchar *d = (wchar *)(b->buf + b->at), *o = d;
    while (*s) {
        uint32_t c = *s++;
        int k = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (k) c &= 0x3F >> k;
        while (k-- && (*s & 0xC0) == 0x80) c = c << 6 | (*s++ & 63);
        if (c >= 0x10000) { *d++ = 0xD800 + ((c - 0x10000) >> 10); *d++ = 0xDC00 + (c & 0x3FF); }
        else *d++ = c;
    }
    *d++ = 0;
    b->at = (char *)d - b->buf;
    return o;
}

static char *put8(buffer *b, const char *s)
{
    char *d = strcpy(b->buf + b->at, s);
    b->at += strlen(s) + 1;
    return d;
}

/* Nothing, empty, localhost or this machine's host name (after any backslashes) is this computer. */
static int is_local(const char *name)
{
    char host[256] = "";
    if (!name) return 1;
    while (*name == '\\') name++;
    gethostname(host, sizeof host);
    return !*name || !strcasecmp(name, "localhost") || !strcasecmp(name, host);
}

static int is_local16(const wchar *name)
{
    char *s = to_utf8(name);
    int local = is_local(s);
    free(s);
    return local;
}

/* Clears an Enum call's outputs, then checks its server and level: 0 when the call may go on. */
static int enum_start(int local, int level, int wanted, void **bufptr, int *entriesread, int *totalentries)
{
    *bufptr = NULL;
    *entriesread = *totalentries = 0;
    return !local ? ERROR_BAD_NETPATH : level != wanted ? ERROR_INVALID_LEVEL : 0;
}

int NetServerEnum(const wchar *servername, int level, void **bufptr, int prefmaxlen, int *entriesread,
                  int *totalentries, uint32_t servertype, const wchar *domain, int *resume_handle)
{
    int refused = enum_start(is_local16(servername), level, 101, bufptr, entriesread, totalentries);
    if (refused) return refused;
    table t = load("servers");
    char *wanted = domain ? to_utf8(domain) : strdup(t.n ? t.r[0].f[0] : "");
    /* SV_TYPE_ALL (every bit) asks for all machines; the domain bit alone among others asks for domains. */
    int domains = servertype != 0xFFFFFFFFu && (servertype & 0x80000000u);
    buffer b = start(&t, sizeof(SERVER_INFO_101));
    SERVER_INFO_101 *a = (SERVER_INFO_101 *)b.buf;
    int n = 0;
    for (int i = 0; i < t.n; i++) {
        char **f = t.r[i].f;
        if (domains) {
            int seen = 0;
            for (int j = 0; j < i; j++) seen |= !strcasecmp(t.r[j].f[0], f[0]);
            if (seen) continue;
            a[n].platform_id = 500;
            a[n].name = put16(&b, f[0]);
            a[n].version_major = a[n].version_minor = 0;
            a[n].type = 0x80000000u;
            a[n].comment = put16(&b, "");
        } else {
            if (strcasecmp(f[0], wanted) || !(num(f[5]) & servertype)) continue;
            a[n].platform_id = num(f[2]);
            a[n].name = put16(&b, f[1]);
            a[n].version_major = num(f[3]);
            a[n].version_minor = num(f[4]);
            a[n].type = num(f[5]);
            a[n].comment = put16(&b, f[6]);
        }
        n++;
    }
    *entriesread = *totalentries = n;
    *bufptr = b.buf;
    free(wanted);
    drop(&t);
    return 0;
}

int NetShareEnum(const char *servername, int level, void **bufptr, int prefmaxlen, int *entriesread,
                 int *totalentries, int *resume_handle)
{
    int refused = enum_start(is_local(servername), level, 2, bufptr, entriesread, totalentries);
    if (refused) return refused;
    table t = load("shares");
    buffer b = start(&t, sizeof(SHARE_INFO_2));
    SHARE_INFO_2 *a = (SHARE_INFO_2 *)b.buf;
    for (int i = 0; i < t.n; i++) {
        char **f = t.r[i].f;
        a[i].netname = put16(&b, f[0]);
        a[i].type = num(f[1]);
        a[i].remark = put16(&b, f[2]);
        a[i].permissions = num(f[3]);
        a[i].max_uses = num(f[4]);
        a[i].current_uses = num(f[5]);
        a[i].path = put16(&b, f[6]);
        a[i].passwd = put16(&b, f[7]);
    }
    *entriesread = *totalentries = t.n;
    *bufptr = b.buf;
    drop(&t);
    return 0;
}

int NetShareAdd(const wchar *servername, int level, const SHARE_INFO_2 *buf, uint32_t parm_err)
{
    if (!is_local16(servername)) return ERROR_BAD_NETPATH;
    if (level != 2) return ERROR_INVALID_LEVEL;
    char *name = to_utf8(buf->netname), *path = to_utf8(buf->path);
    char *remark = to_utf8(buf->remark), *passwd = to_utf8(buf->passwd);
    struct stat st;
    int result = 0;
    table t = load("shares");
    if (!name || !*name || strpbrk(name, "\\/:*?\"<>|")) result = ERROR_INVALID_NAME;
    else if (!path || stat(path, &st) || !S_ISDIR(st.st_mode)) result = NERR_UnknownDevDir;
    for (int i = 0; i < t.n && !result; i++)
        if (!strcasecmp(t.r[i].f[0], name)) result = NERR_DuplicateShare;
    if (!result) {
        char number[3][16];
        snprintf(number[0], 16, "%u", buf->type);
        snprintf(number[1], 16, "%u", buf->permissions);
        snprintf(number[2], 16, "%d", (int32_t)buf->max_uses);
        t.r = realloc(t.r, (t.n + 1) * sizeof(row));
        row *r = &t.r[t.n++];
        const char *f[FIELDS] = { name, number[0], remark ? remark : "", number[1], number[2], "0",
                                  path, passwd ? passwd : "" };
        for (int j = 0; j < FIELDS; j++) r->f[j] = strdup(f[j]);
        r->gone = 0;
        save("shares", &t, 8);
    }
    drop(&t);
    free(name); free(path); free(remark); free(passwd);
    return result;
}

int NetShareDel(const wchar *servername, const wchar *netname, int reserved)
{
    if (!is_local16(servername)) return ERROR_BAD_NETPATH;
    char *name = to_utf8(netname);
    int found = 0;
    table t = load("shares");
    for (int i = 0; i < t.n && name; i++)
        if (!strcasecmp(t.r[i].f[0], name)) found = t.r[i].gone = 1;
    if (found) save("shares", &t, 8);
    drop(&t);
    free(name);
    return found ? 0 : NERR_NetNameNotFound;
}

int NetSessionEnum(const wchar *servername, const wchar *uncclientname, const wchar *username, int level,
                   void **bufptr, int prefmaxlen, int *entriesread, int *totalentries, int *resume_handle)
{
    int refused = enum_start(is_local16(servername), level, 502, bufptr, entriesread, totalentries);
    if (refused) return refused;
    table t = load("sessions"), files = load("files");
    buffer b = start(&t, sizeof(SESSION_INFO_502));
    SESSION_INFO_502 *a = (SESSION_INFO_502 *)b.buf;
    for (int i = 0; i < t.n; i++) {
        char **f = t.r[i].f;
        a[i].cname = put16(&b, f[0]);
        a[i].username = put16(&b, f[1]);
        a[i].num_opens = 0;
        for (int j = 0; j < files.n; j++) a[i].num_opens += !strcasecmp(files.r[j].f[4], f[1]);
        a[i].time = num(f[2]);
        a[i].idle_time = num(f[3]);
        a[i].user_flags = num(f[4]);
        a[i].cltype_name = put16(&b, f[5]);
        a[i].transport = put16(&b, f[6]);
    }
    *entriesread = *totalentries = t.n;
    *bufptr = b.buf;
    drop(&t);
    drop(&files);
    return 0;
}

int NetSessionDel(const wchar *servername, const wchar *uncclientname, const wchar *username)
{
    if (!is_local16(servername)) return ERROR_BAD_NETPATH;
    char *user = to_utf8(username);
    int found = 0;
    table t = load("sessions"), files = load("files");
    for (int i = 0; i < t.n && user; i++)
        if (!strcasecmp(t.r[i].f[1], user)) found = t.r[i].gone = 1;
    if (found) {
        for (int i = 0; i < files.n; i++) files.r[i].gone = !strcasecmp(files.r[i].f[4], user);
        save("sessions", &t, 7);
        save("files", &files, 5);
    }
    drop(&t);
    drop(&files);
    free(user);
    return found ? 0 : NERR_ClientNameNotFound;
}

int NetFileEnum(const char *servername, const char *basepath, const char *username, int level,
                void **bufptr, int prefmaxlen, int *entriesread, int *totalentries, void *resume_handle)
{
    int refused = enum_start(is_local(servername), level, 3, bufptr, entriesread, totalentries);
    if (refused) return refused;
    table t = load("files");
    buffer b = start(&t, sizeof(FILE_INFO_3));
    FILE_INFO_3 *a = (FILE_INFO_3 *)b.buf;
    for (int i = 0; i < t.n; i++) {
        char **f = t.r[i].f;
        a[i].id = num(f[0]);
        a[i].permission = num(f[1]);
        a[i].num_locks = num(f[2]);
        a[i].pathname = put8(&b, f[3]);
        a[i].username = put8(&b, f[4]);
    }
    *entriesread = *totalentries = t.n;
    *bufptr = b.buf;
    drop(&t);
    return 0;
}

int NetFileClose(const wchar *servername, uint32_t fileid)
{
    if (!is_local16(servername)) return ERROR_BAD_NETPATH;
    int found = 0;
    table t = load("files");
    for (int i = 0; i < t.n; i++)
        if (num(t.r[i].f[0]) == fileid) found = t.r[i].gone = 1;
    if (found) save("files", &t, 5);
    drop(&t);
    return found ? 0 : NERR_FileIdNotFound;
}

int NetApiBufferFree(void *buffer)
{
    free(buffer);
    return 0;
}
