/* Stand-in for the native remote-control library remotelb.dll (not the real one), for the Visual
   Basic wrapper in src/remotelb.vb. One object a process, server or client, over TCP; commands and
   answers are text lines with the wrapper's TCP_CMD_* keywords. No threads: every call polls the
   sockets on the caller's thread. A client introduces itself with "cindex:N####key". */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdarg.h>
#include <errno.h>
#include <unistd.h>
#include <poll.h>
#include <time.h>
#include <netdb.h>
#include <arpa/inet.h>

#define API __attribute__((visibility("default")))
#define NS 16    /* site indexes 0..NS-1 */
#define NC 32    /* connections */
#define WAIT 5000 /* ms, for the answers of the calls that take no timeout */

typedef void (*TStr)(const char *);
typedef void (*TProc)(void);
typedef struct Line { struct Line *next; char s[]; } Line;
typedef struct { int used, fd, site; char *buf; size_t n, cap; } Conn;

static int mode, multi, listenfd = -1, logon, myindex; /* mode: 0 none, 1 server, 2 client */
static char port[32], addr[256], key[256];
static TStr proc, logp;
static TProc onconn, ondisc;
static Conn cs[NC];
static Line *head[NS], *tail[NS];

static void say(int event, const char *fmt, ...) {
    char b[512];
    va_list a;
    if (!logp || (event && !logon)) return;
    va_start(a, fmt); vsnprintf(b, sizeof b, fmt, a); va_end(a);
    logp(b);
}

static void push(int s, const char *t) {
    Line *l = malloc(sizeof *l + strlen(t) + 1);
    strcpy(l->s, t); l->next = 0;
    if (tail[s]) tail[s]->next = l; else head[s] = l;
    tail[s] = l;
}

/* Takes the oldest line of site s that starts with prefix (any line when prefix is 0). */
static Line *take(int s, const char *prefix) {
    Line *prev = 0;
    if (s < 0 || s >= NS) return 0;
    for (Line *l = head[s]; l; prev = l, l = l->next)
        if (!prefix || !strncmp(l->s, prefix, strlen(prefix))) {
            if (prev) prev->next = l->next; else head[s] = l->next;
            if (tail[s] == l) tail[s] = prev;
            return l;
        }
    return 0;
}

/* The connection of site s, or of any site when s is -1. */
static Conn *find(int s) {
    for (int i = 0; i < NC; i++)
        if (cs[i].used && cs[i].site >= 0 && (s < 0 || cs[i].site == s)) return &cs[i];
    return 0;
}

static void shut(Conn *c) {
    close(c->fd); free(c->buf);
    memset(c, 0, sizeof *c);
}

static void drop(Conn *c) {
    int s = c->site;
    shut(c);
    if (s < 0) return;
    say(1, "site %d disconnected", s);
    if (ondisc) ondisc();
}

static Conn *add(int fd, int site) {
    for (int i = 0; i < NC; i++)
        if (!cs[i].used) {
            cs[i].used = 1; cs[i].fd = fd; cs[i].site = site;
            return &cs[i];
        }
    close(fd);
    return 0;
}

static void got(Conn *c, const char *t) {
    const char *k = strstr(t, "####");
    int s;
    if (c->site >= 0) { push(c->site, t); return; }
    s = multi ? atoi(t + 7) : 0;
    if (strncmp(t, "cindex:", 7) || s < 0 || s >= NS || find(s) ||
        (multi && key[0] && (!k || strcmp(k + 4, key)))) {
        say(1, "client refused: %s", t);
        shut(c);
        return;
    }
    c->site = s;
    say(1, "site %d connected", s);
    if (onconn) onconn();
}

static void pump(int ms) {
    struct pollfd p[NC + 1];
    int m = 0, map[NC + 1];
    if (listenfd >= 0) { p[m].fd = listenfd; p[m].events = POLLIN; map[m++] = -1; }
    for (int i = 0; i < NC; i++)
        if (cs[i].used) { p[m].fd = cs[i].fd; p[m].events = POLLIN; map[m++] = i; }
    if (poll(p, m, ms) <= 0) return;
    for (int j = 0; j < m; j++) {
        Conn *c = &cs[map[j] < 0 ? 0 : map[j]];
        char *e;
        ssize_t r;
        if (!p[j].revents) continue;
        if (map[j] < 0) { int fd = accept(listenfd, 0, 0); if (fd >= 0) add(fd, -1); continue; }
        if (!c->used || c->fd != p[j].fd) continue;
        if (c->cap - c->n < 4096) c->buf = realloc(c->buf, c->cap = c->cap * 2 + 4096);
        r = recv(c->fd, c->buf + c->n, c->cap - c->n, 0);
        if (r <= 0) { drop(c); continue; }
        c->n += r;
        while (c->used && (e = memchr(c->buf, '\n', c->n))) {
            char *t = strndup(c->buf, e - c->buf);
            if (e > c->buf && e[-1] == '\r') t[e - c->buf - 1] = 0;
            c->n -= e + 1 - c->buf;
            memmove(c->buf, e + 1, c->n);
            got(c, t);
            free(t);
        }
    }
}

static long long now(void) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1000LL + t.tv_nsec / 1000000;
}

/* Waits for site s's line that starts with prefix: 0 when none comes in time or there is no client. */
static Line *wait_for(int s, const char *prefix, int ms) {
    long long end = now() + ms;
    for (;;) {
        Line *l = take(s, prefix);
        if (l || !find(s) || now() >= end) return l;
        pump(10);
    }
}

static void sendf(int s, const char *fmt, ...) {
    Conn *c = find(s);
    va_list a;
    int n;
    char *b;
    if (!c) return;
    va_start(a, fmt); n = vsnprintf(0, 0, fmt, a); va_end(a);
    b = malloc(n + 2);
    va_start(a, fmt); vsnprintf(b, n + 1, fmt, a); va_end(a);
    b[n] = '\n';
    send(c->fd, b, n + 1, MSG_NOSIGNAL);
    free(b);
}

/* Position in keys of the answer's key, -1 when no answer comes. */
static int answer(int s, const char *prefix, const char **keys, int ms, unsigned char *data, int size) {
    Line *l = wait_for(s, prefix, ms);
    int k = -1;
    if (!l) return -1;
    for (int i = 0; keys[i] && k < 0; i++) {
        const char *v = l->s + strlen(prefix);
        size_t n = strlen(keys[i]);
        if (!strncmp(v, keys[i], n) && (!v[n] || v[n] == ',')) k = i;
    }
    if (data && k == 0 && strchr(l->s, ','))
        for (int i = 0; i < size; i++) sscanf(strchr(l->s, ',') + 1 + 2 * i, "%2hhx", &data[i]);
    free(l);
    return k;
}

static long number(int s, const char *prefix, int ms) {
    Line *l = wait_for(s, prefix, ms);
    long v = l ? strtol(l->s + strlen(prefix), 0, 10) : -1;
    free(l);
    return v;
}

static const char *BUFKEYS[] = {"good", "outofrange", "sizeoutofrange", "protectedmodeact", 0};
static const char *SAVEKEYS[] = {"ok", "err", 0};

static int bufop(int s, int bi, int a, unsigned char *b, int n, int ms, int wr) {
    char *hex = calloc(1, 2 * (size_t)n + 2), bix[16] = "";
    if (wr) { hex[0] = ','; for (int i = 0; i < n; i++) sprintf(hex + 1 + 2 * i, "%02X", b[i]); }
    if (bi >= 0) sprintf(bix, "%d,", bi);
    sendf(s, "%s%s%d,%d%s", wr ? (bi < 0 ? "writebuffer:" : "writebufferex:") : (bi < 0 ? "readbuffer:" : "readbufferex:"),
          bix, a, n, hex);
    free(hex);
    return answer(s, wr ? "writebufferresult:" : "readbufferresult:", BUFKEYS, ms, wr ? 0 : b, n);
}

API void MakeClientServertCloseConnectionAndFree(void) {
    for (int i = 0; i < NC; i++) if (cs[i].used) shut(&cs[i]);
    for (int s = 0; s < NS; s++) { Line *l; while ((l = take(s, 0))) free(l); }
    if (listenfd >= 0) close(listenfd);
    listenfd = -1; mode = 0; proc = logp = 0; onconn = ondisc = 0;
}

static void server(int m, TStr p, TStr lg, TProc c, TProc d, const char *po) {
    struct sockaddr_in a = {0};
    int one = 1;
    MakeClientServertCloseConnectionAndFree();
    mode = 1; multi = m; proc = p; logp = lg; onconn = c; ondisc = d;
    snprintf(port, sizeof port, "%s", po);
    a.sin_family = AF_INET; a.sin_port = htons(atoi(po));
    listenfd = socket(AF_INET, SOCK_STREAM, 0);
    setsockopt(listenfd, SOL_SOCKET, SO_REUSEADDR, &one, sizeof one);
    if (bind(listenfd, (struct sockaddr *)&a, sizeof a) || listen(listenfd, 8)) {
        say(0, "cannot listen on port %s: %s", po, strerror(errno));
        close(listenfd); listenfd = -1;
    } else say(1, "listening on port %s", po);
}

API void CreateServerAndMakeListenToClients(TStr p, TStr lg, TProc c, TProc d, const char *po) { server(0, p, lg, c, d, po); }
API void CreateServerAndMakeListenToMultiClients(int m, TStr p, TStr lg, TProc c, TProc d, const char *po) { server(m, p, lg, c, d, po); }

API void MakeClientConnectionToServer(int show) {
    struct addrinfo h = {0}, *r;
    int e, fd = -1;
    if (mode != 2 || find(0)) return;
    h.ai_family = AF_INET; h.ai_socktype = SOCK_STREAM;
    if (!(e = getaddrinfo(addr, port, &h, &r))) {
        fd = socket(AF_INET, SOCK_STREAM, 0);
        if (connect(fd, r->ai_addr, r->ai_addrlen)) { close(fd); fd = -1; }
        freeaddrinfo(r);
    }
    if (fd < 0) {
        if (show) say(0, "cannot connect to %s:%s: %s", addr, port, e ? gai_strerror(e) : strerror(errno));
        return;
    }
    add(fd, 0);
    sendf(0, "cindex:%d####%s", myindex, key);
    say(1, "connected to %s:%s", addr, port);
}

API void CreateClientAndMakeConnectionToServer_CINDEX(int i, TStr p, TStr lg, const char *po, const char *ad) {
    MakeClientServertCloseConnectionAndFree();
    mode = 2; myindex = i; proc = p; logp = lg;
    snprintf(port, sizeof port, "%s", po);
    snprintf(addr, sizeof addr, "%s", ad);
    MakeClientConnectionToServer(0);
}
API void CreateClientAndMakeConnectionToServer(TStr p, TStr lg, const char *po, const char *ad) {
    CreateClientAndMakeConnectionToServer_CINDEX(0, p, lg, po, ad);
}

API void MakeClientDisconnectionFromServer(void) { Conn *c = find(0); if (mode == 2 && c) drop(c); }
API void SendLineToServer(const char *line) { if (mode == 2) sendf(0, "%s", line); }
API void SendOperationResultToServer(unsigned char r) {
    static const char *names[] = {"oprGood", "oprFail", "oprHWError", "oprNone"};
    if (mode == 2) sendf(0, "opresult:%s", names[r < 4 ? r : 3]);
}

API int ClientServerObjectExists(void) { return mode != 0; }
API int ClientIsConnected(void) { pump(0); return mode == 2 && find(0); }
API int ClientConnectionIsClosed(void) { pump(0); return !find(-1); }
API int ServerHasConnectedClient(void) { pump(0); return mode == 1 && find(-1); }
API int GetIfAnyClientAppIsConnectedToServer(void) { return ServerHasConnectedClient(); }
API int GetIfClientAppWithOrdNumExists(int i) { pump(0); return mode == 1 && i >= 0 && find(i); }
API void EnableWriteEventsToLog(int v) { logon = v; }
API void SetMultiprogRCValidationKey(const char *k) { snprintf(key, sizeof key, "%s", k ? k : ""); }
API const char *GetCurrentPort(void) { return mode ? port : 0; }

API const char *GetCurrentAddr(void) {
    static char b[INET_ADDRSTRLEN];
    struct sockaddr_in a;
    socklen_t n = sizeof a;
    Conn *c = find(-1);
    if (mode != 1) return mode ? addr : 0;
    if (getsockname(c ? c->fd : listenfd, (struct sockaddr *)&a, &n)) return 0;
    return inet_ntop(AF_INET, &a.sin_addr, b, sizeof b);
}

API void ClientServerProcessMessages(void) {
    Line *l;
    pump(0);
    for (int s = 0; proc && s < NS; s++)
        while (proc && (l = take(s, 0))) { proc(l->s); free(l); }
}

API const char *GetCommandStringFromFIFO_CINDEX(int i) {
    static Line *last;
    pump(0);
    free(last);
    last = take(i, 0);
    return last ? last->s : 0;
}
API const char *GetCommandStringFromFIFO(void) { return GetCommandStringFromFIFO_CINDEX(0); }

/* Commands without an answer to wait for, each with its _CINDEX twin. */
#define CMD(name, kw) \
    API void SEND_CMD_##name##_CINDEX(int i) { sendf(i, kw); } \
    API void SEND_CMD_##name(void) { sendf(0, kw); }
#define CMDS(name, kw) \
    API void SEND_CMD_##name##_CINDEX(int i, const char *v) { sendf(i, kw "%s", v); } \
    API void SEND_CMD_##name(const char *v) { sendf(0, kw "%s", v); }
#define CMDI(name, kw) \
    API void SEND_CMD_##name##_CINDEX(int i, int v) { sendf(i, kw "%d", v); } \
    API void SEND_CMD_##name(int v) { sendf(0, kw "%d", v); }

CMD(BringToFront, "bringtofront")
CMD(ShowMainForm, "showmainform")
CMD(HideMainForm, "hidemainform")
CMD(RefreshTrayIcon, "refreshtrayicon")
CMD(CloseApp, "closeapp")
CMD(BlankCheckDevice, "blankcheck")
CMD(ReadDevice, "readdevice")
CMD(VerifyDevice, "verifydevice")
CMD(ProgramDevice, "programdevice")
CMD(EraseDevice, "erasedevice")
CMD(RepeatLastDevOperation, "repeatlastoperation")
CMD(Stop, "stopoperation")
CMD(GetProgStatus, "getprogstatus")
CMD(Quest_is_Client_Ready, "clienprogramisready")
CMD(GetProgrammerSiteNameAndSN, "getprognameandsn")
CMD(REFIND_PGM, "refindpgm")
CMD(SelfTest, "selftest")
CMD(SelfTestPlus, "selftestplus")
CMDS(LoadFile, "loadfile:")
CMDS(LoadProject, "loadproject:")
CMDS(PROCESS_CMDLINE, "cmdlineparams:")
CMDS(EPROMFLASH_AutoSelect, "autoseldevice:")
CMDI(AutoYES_Mode, "autoyes:")
CMDI(SoundMode, "soundmode:")
CMDI(ChecksumMode, "checksummode:")

API void SEND_CMD_EPROMFLASH_AutoSelec(const char *v) { SEND_CMD_EPROMFLASH_AutoSelect(v); }
API void SEND_CMD_SelectDevice_CINDEX(int i, const char *manuf, const char *name) { sendf(i, "selectdevice:%s####%s", name, manuf); }
API void SEND_CMD_SelectDevice(const char *manuf, const char *name) { SEND_CMD_SelectDevice_CINDEX(0, manuf, name); }
API void SEND_MSGBOX_CONNECT_ISP_ANSWER_TO_CLIENT_CINDEX(int i, int ok) { sendf(i, "msgispcntclosed:%d", ok != 0); }
API void SEND_MSGBOX_CONNECT_ISP_ANSWER_TO_CLIENT(int ok) { SEND_MSGBOX_CONNECT_ISP_ANSWER_TO_CLIENT_CINDEX(0, ok); }
API void SEND_CMD_SAVE_LOGWIN_TO_FILE_CINDEX(int i, const char *f, int rw) { sendf(i, "savelogtofile:%d,%s", rw != 0, f); }

/* Commands that wait for their answer. */
API int SEND_CMD_SaveFile(const char *f, int fmt, int ms) {
    sendf(0, "savefile:%d,%s", fmt, f);
    return answer(0, "savefileresult:", SAVEKEYS, ms, 0, 0);
}
API int SEND_CMD_RBUFFER_EX_CINDEX(int i, int bi, int a, unsigned char *b, int n, int ms) { return bufop(i, bi, a, b, n, ms, 0); }
API int SEND_CMD_WBUFFER_EX_CINDEX(int i, int bi, int a, unsigned char *b, int n, int ms) { return bufop(i, bi, a, b, n, ms, 1); }
API int SEND_CMD_RBUFFER_CINDEX(int i, int a, unsigned char *b, int n, int ms) { return bufop(i, -1, a, b, n, ms, 0); }
API int SEND_CMD_WBUFFER_CINDEX(int i, int a, unsigned char *b, int n, int ms) { return bufop(i, -1, a, b, n, ms, 1); }
API int SEND_CMD_RBUFFER_EX(int bi, int a, unsigned char *b, int n, int ms) { return bufop(0, bi, a, b, n, ms, 0); }
API int SEND_CMD_WBUFFER_EX(int bi, int a, unsigned char *b, int n, int ms) { return bufop(0, bi, a, b, n, ms, 1); }
API int SEND_CMD_RBUFFER(int a, unsigned char *b, int n, int ms) { return bufop(0, -1, a, b, n, ms, 0); }
API int SEND_CMD_WBUFFER(int a, unsigned char *b, int n, int ms) { return bufop(0, -1, a, b, n, ms, 1); }

API int SEND_CMD_GetDev_Checksum(int ms, int *p) {
    long v;
    sendf(0, "getdevchecksum");
    v = number(0, "getdevchecksumresult:", ms);
    if (v != -1) *p = (int)v;
    return (int)v;
}

API int SEND_CMD_CreditBox_GetTotalAvailableCredits_CINDEX(int i) { sendf(i, "getcredits"); return (int)number(i, "credits:", WAIT); }
API int SEND_CMD_CreditBox_GetTotalAvailableCredits(void) { return SEND_CMD_CreditBox_GetTotalAvailableCredits_CINDEX(0); }

API int SEND_CMD_GetProgrammerConnectedStatus_CINDEX(int i) {
    static const char *keys[] = {"ready", 0};
    sendf(i, "getprogreadystatus");
    return answer(i, "programmerreadystatus:", keys, WAIT, 0, 0) == 0;
}
API int SEND_CMD_GetProgrammerConnectedStatus(void) { return SEND_CMD_GetProgrammerConnectedStatus_CINDEX(0); }

API const char *SEND_CMD_GET_PG4UW_VERSION_CINDEX(int i, int ms) {
    static Line *last;
    sendf(i, "getversion");
    free(last);
    last = wait_for(i, "version:", ms);
    return last ? last->s + 8 : 0;
}
API const char *SEND_CMD_GET_PG4UW_VERSION(int ms) { return SEND_CMD_GET_PG4UW_VERSION_CINDEX(0, ms); }
