/*
 * dshdr2.c: a stand-in for the native SECS/HSMS communication library dshdr2.dll, which cannot be
 * had here. It is not that library: it does the work of the calls that the two sample programs
 * make (comm.def, the HSMS-SS link over TCP, transactions and SECS-II items) and no more, with no
 * threads: the sockets are moved on inside the calls that take a port or a device.
 * gcc builds it into libdshdr2.so; each program's exe.config maps the decorated exports of
 * dshdr2.dll (_D_StartDriver@4 and the rest) onto the plain names below.
 *
 * comm.def, a format of this stand-in's own; '#' starts a comment line:
 *   PORT   <port no> ACTIVE|PASSIVE <host> <tcp port>
 *   DEVICE <device no> <port no> <device id> <T3 seconds>
 */
#include <errno.h>
#include <fcntl.h>
#include <netdb.h>
#include <poll.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <time.h>
#include <unistd.h>

/* Result codes, as dshdr2.vb defines them. */
#define EI_NORMAL 0
#define EI_POLL_TRUE 1
#define EI_SEND_OK 2
#define EI_NOT_READY 1
#define EI_ERROR (-1)
#define EI_DVR_NOT_OPENED (-2)
#define EI_DVR_ALREADY_OPENED (-3)
#define EI_DEVICE_NOT_OPENED (-4)
#define EI_DEVICE_ALREADY_OPENED (-5)
#define EI_DEVICE_UNDEFINED (-6)
#define EI_PORT_NOT_OPENED (-7)
#define EI_PORT_ALREADY_OPENED (-8)
#define EI_PORT_UNDEFINED (-9)
#define EI_POLL_FALSE (-10)
#define EI_SEND_FAIL (-11)
#define EI_TRID_BUSY (-12)
#define EI_TRID_NOT_FOUND (-13)
#define EI_TR_TIMEOUT (-14)
#define EI_TYPE_ERR (-17)
#define EI_ITEM_POS_ERR (-18)
#define EI_MSG_FORMAT_ERR (-20)
#define EI_MSG_SIZE_ERR (-21)

#define AVAILABLE_TRID 1
#define ITEM_L 0
#define ITEM_END 61
#define MAX_PORT 16
#define MAX_DEVICE 128
#define MAX_TRID 32

/* HSMS SType values */
#define SELECT_REQ 1
#define SELECT_RSP 2
#define SEPARATE_REQ 9

/* The message record, laid out as dshdr2.vb's DSHMSG. work holds the buffer's size while items
 * are put; work2 is the read position while items are got. */
typedef struct {
    uint32_t s, f, wbit;
    int32_t length;
    unsigned char *buffer;
    int32_t error, next;
    void *txtp;
    int32_t txtc, work, work2;
} DSHMSG;

typedef struct {
    int defined, passive, tcpport;
    char host[256];
    int opened, lsock, sock, connecting, selected, select_sent;
    long long retry_ms;
    unsigned char *rbuf;
    size_t rlen, rcap;
} PORT;

typedef struct {
    int defined, port, devid, t3, opened;
} DEVICE;

enum { T_FREE, T_IN, T_WAIT, T_REPLY, T_TIMEOUT };

typedef struct {
    int state, dev, reported;
    unsigned s, f, w;
    uint32_t sys;
    long long seq, deadline_ms;
    unsigned char *body;
    int len;
} TRID;

static int drv_open;
static PORT ports[MAX_PORT];
static DEVICE devices[MAX_DEVICE];
static TRID trids[MAX_TRID];
static uint32_t sysno;
static long long evseq;

static long long now_ms(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec * 1000LL + ts.tv_nsec / 1000000;
}

static void put_be(unsigned char *q, uint32_t v, int n)
{
    while (n-- > 0) {
        q[n] = (unsigned char)v;
        v >>= 8;
    }
}

static uint32_t get_be(const unsigned char *q, int n)
{
    uint32_t v = 0;
    while (n-- > 0)
        v = v << 8 | *q++;
    return v;
}

/* ---- the TCP link and HSMS ---- */

static void close_link(PORT *p)
{
    if (p->sock >= 0)
        close(p->sock);
    p->sock = -1;
    p->connecting = p->selected = p->select_sent = 0;
    p->rlen = 0;
    p->retry_ms = now_ms() + 1000;
}

static int send_all(int sock, const unsigned char *b, size_t n)
{
    while (n > 0) {
        ssize_t k = send(sock, b, n, MSG_NOSIGNAL);
        if (k > 0) {
            b += k;
            n -= (size_t)k;
            continue;
        }
        struct pollfd pf = { sock, POLLOUT, 0 };
        if (k < 0 && errno != EAGAIN && errno != EWOULDBLOCK && errno != EINTR)
            return -1;
        if (poll(&pf, 1, 1000) <= 0)
            return -1;
    }
    return 0;
}

static int send_frame(PORT *p, unsigned sid, unsigned b2, unsigned b3, unsigned stype, uint32_t sys,
                      const unsigned char *body, int len)
{
    unsigned char h[14];
    put_be(h, 10 + (uint32_t)len, 4);
    put_be(h + 4, sid, 2);
    h[6] = (unsigned char)b2;
    h[7] = (unsigned char)b3;
    h[8] = 0;
    h[9] = (unsigned char)stype;
    put_be(h + 10, sys, 4);
    if (p->sock < 0 || send_all(p->sock, h, 14) < 0 || (len > 0 && send_all(p->sock, body, len) < 0)) {
        close_link(p);
        return -1;
    }
    return 0;
}

static int port_has_open_device(int pt)
{
    for (int i = 0; i < MAX_DEVICE; i++)
        if (devices[i].opened && devices[i].port == pt)
            return 1;
    return 0;
}

static int new_socket(PORT *p, struct addrinfo **ai)
{
    struct addrinfo hints = { 0 };
    char svc[16];
    hints.ai_family = AF_INET;
    hints.ai_socktype = SOCK_STREAM;
    snprintf(svc, sizeof svc, "%d", p->tcpport);
    if (getaddrinfo(p->host, svc, &hints, ai) != 0)
        return -1;
    int s = socket(AF_INET, SOCK_STREAM, 0);
    if (s >= 0)
        fcntl(s, F_SETFL, fcntl(s, F_GETFL) | O_NONBLOCK);
    else
        freeaddrinfo(*ai);
    return s;
}

static void free_trid(TRID *t)
{
    free(t->body);
    memset(t, 0, sizeof *t);
}

static TRID *alloc_trid(int dv)
{
    for (int i = 0; i < MAX_TRID; i++)
        if (trids[i].state == T_FREE) {
            trids[i].dev = dv;
            return &trids[i];
        }
    return NULL;
}

static void keep_body(TRID *t, unsigned b2, unsigned b3, const unsigned char *body, int len)
{
    t->s = b2 & 0x7f;
    t->f = b3;
    t->w = b2 >> 7;
    t->body = malloc(len > 0 ? len : 1);
    memcpy(t->body, body, len);
    t->len = len;
    t->reported = 0;
    t->seq = ++evseq;
}

/* A data message: the reply to one of our requests (same device and system bytes), else a primary
 * (odd function) for the device whose id is the session id. Anything else is dropped. */
static void deliver(int pt, unsigned sid, unsigned b2, unsigned b3, uint32_t sys,
                    const unsigned char *body, int len)
{
    int dv;
    for (dv = 0; dv < MAX_DEVICE; dv++)
        if (devices[dv].opened && devices[dv].port == pt && devices[dv].devid == (int)sid)
            break;
    if (dv == MAX_DEVICE)
        return;
    for (int i = 0; i < MAX_TRID; i++)
        if (trids[i].state == T_WAIT && trids[i].dev == dv && trids[i].sys == sys) {
            trids[i].state = T_REPLY;
            keep_body(&trids[i], b2, b3, body, len);
            return;
        }
    TRID *t = (b3 & 1) ? alloc_trid(dv) : NULL;
    if (t) {
        t->state = T_IN;
        t->sys = sys;
        keep_body(t, b2, b3, body, len);
    }
}

static void handle_frame(int pt, const unsigned char *m, uint32_t n)
{
    PORT *p = &ports[pt];
    unsigned sid = get_be(m, 2), b2 = m[2], b3 = m[3], stype = m[5];
    uint32_t sys = get_be(m + 6, 4);
    switch (stype) {
    case SELECT_REQ: {
        int ok = port_has_open_device(pt);
        if (send_frame(p, 0xffff, 0, ok ? 0 : 2, SELECT_RSP, sys, NULL, 0) == 0 && ok)
            p->selected = 1;
        break;
    }
    case SELECT_RSP:
        p->select_sent = 0;
        if (b3 == 0)
            p->selected = 1;
        else
            p->retry_ms = now_ms() + 1000;
        break;
    case SEPARATE_REQ:
        p->selected = p->select_sent = 0;
        p->retry_ms = now_ms() + 1000;
        break;
    case 0:
        if (p->selected)
            deliver(pt, sid, b2, b3, sys, m + 10, (int)n - 10);
        break;
    }
}

static void pump_port(int pt)
{
    PORT *p = &ports[pt];
    if (!p->opened)
        return;
    if (p->sock < 0) {
        if (p->passive) {
            p->sock = accept(p->lsock, NULL, NULL);
            if (p->sock < 0)
                return;
            fcntl(p->sock, F_SETFL, fcntl(p->sock, F_GETFL) | O_NONBLOCK);
        } else {
            struct addrinfo *ai;
            if (now_ms() < p->retry_ms)
                return;
            if ((p->sock = new_socket(p, &ai)) < 0) {
                close_link(p);
                return;
            }
            int r = connect(p->sock, ai->ai_addr, ai->ai_addrlen);
            freeaddrinfo(ai);
            if (r < 0 && errno != EINPROGRESS) {
                close_link(p);
                return;
            }
            p->connecting = r < 0;
        }
    }
    if (p->connecting) {
        struct pollfd pf = { p->sock, POLLOUT, 0 };
        int err = 0;
        socklen_t l = sizeof err;
        if (poll(&pf, 1, 0) <= 0)
            return;
        getsockopt(p->sock, SOL_SOCKET, SO_ERROR, &err, &l);
        if (err) {
            close_link(p);
            return;
        }
        p->connecting = 0;
    }
    for (;;) {
        if (p->rcap - p->rlen < 4096) {
            p->rcap = p->rcap * 2 + 65536;
            p->rbuf = realloc(p->rbuf, p->rcap);
        }
        ssize_t k = recv(p->sock, p->rbuf + p->rlen, p->rcap - p->rlen, 0);
        if (k > 0) {
            p->rlen += (size_t)k;
        } else if (k == 0 || (errno != EAGAIN && errno != EWOULDBLOCK && errno != EINTR)) {
            close_link(p);
            return;
        } else {
            break;
        }
    }
    while (p->rlen >= 4) {
        uint32_t n = get_be(p->rbuf, 4);
        if (p->rlen < 4 + (size_t)n)
            break;
        if (n >= 10)
            handle_frame(pt, p->rbuf + 4, n);
        if (p->sock < 0)
            return;
        p->rlen -= 4 + n;
        memmove(p->rbuf, p->rbuf + 4 + n, p->rlen);
    }
    if (!p->passive && !p->selected && !p->select_sent && now_ms() >= p->retry_ms && port_has_open_device(pt)
        && send_frame(p, 0xffff, 0, 0, SELECT_REQ, ++sysno, NULL, 0) == 0)
        p->select_sent = 1;
}

static void pump(void)
{
    for (int i = 0; i < MAX_PORT; i++)
        pump_port(i);
}

static int check_device(int dv)
{
    if (!drv_open)
        return EI_DVR_NOT_OPENED;
    if (dv < 0 || dv >= MAX_DEVICE || !devices[dv].defined)
        return EI_DEVICE_UNDEFINED;
    if (!devices[dv].opened)
        return EI_DEVICE_NOT_OPENED;
    pump();
    return EI_NORMAL;
}

static int check_port(int pt)
{
    if (!drv_open)
        return EI_DVR_NOT_OPENED;
    if (pt < 0 || pt >= MAX_PORT || !ports[pt].defined)
        return EI_PORT_UNDEFINED;
    return ports[pt].opened ? EI_NORMAL : EI_PORT_NOT_OPENED;
}

static TRID *find_trid(int trid)
{
    if (trid < 1 || trid > MAX_TRID || trids[trid - 1].state == T_FREE)
        return NULL;
    return &trids[trid - 1];
}

/* ---- driver, ports and devices ---- */

int D_StartDriver(const char *config)
{
    char line[512], mode[16], host[256];
    int a, b, c, d, bad = 0;
    if (drv_open)
        return EI_DVR_ALREADY_OPENED;
    FILE *fp = fopen(config, "r");
    if (!fp)
        return EI_ERROR;
    memset(ports, 0, sizeof ports);
    memset(devices, 0, sizeof devices);
    while (!bad && fgets(line, sizeof line, fp)) {
        char *h = line + strspn(line, " \t\r\n");
        if (*h == '#' || *h == 0)
            continue;
        if (sscanf(h, "PORT %d %15s %255s %d", &a, mode, host, &b) == 4 && a >= 0 && a < MAX_PORT
            && (!strcmp(mode, "ACTIVE") || !strcmp(mode, "PASSIVE"))) {
            PORT *p = &ports[a];
            p->defined = 1;
            p->passive = !strcmp(mode, "PASSIVE");
            strcpy(p->host, host);
            p->tcpport = b;
            p->sock = p->lsock = -1;
        } else if (sscanf(h, "DEVICE %d %d %d %d", &a, &b, &c, &d) == 4 && a >= 0 && a < MAX_DEVICE
                   && b >= 0 && b < MAX_PORT) {
            DEVICE *v = &devices[a];
            v->defined = 1;
            v->port = b;
            v->devid = c;
            v->t3 = d;
        } else {
            bad = 1;
        }
    }
    fclose(fp);
    if (bad)
        return EI_ERROR;
    drv_open = 1;
    return EI_NORMAL;
}

int D_StopPort(int pt);

int D_StopDriver(void)
{
    if (!drv_open)
        return EI_DVR_NOT_OPENED;
    for (int i = 0; i < MAX_PORT; i++)
        if (ports[i].opened)
            D_StopPort(i);
    for (int i = 0; i < MAX_TRID; i++)
        free_trid(&trids[i]);
    memset(devices, 0, sizeof devices);
    drv_open = 0;
    return EI_NORMAL;
}

int D_StartPort(int pt)
{
    int e = check_port(pt);
    if (e != EI_PORT_NOT_OPENED)
        return e ? e : EI_PORT_ALREADY_OPENED;
    PORT *p = &ports[pt];
    p->retry_ms = 0;
    if (p->passive) {
        struct addrinfo *ai;
        int one = 1;
        if ((p->lsock = new_socket(p, &ai)) < 0)
            return EI_ERROR;
        setsockopt(p->lsock, SOL_SOCKET, SO_REUSEADDR, &one, sizeof one);
        int r = bind(p->lsock, ai->ai_addr, ai->ai_addrlen);
        freeaddrinfo(ai);
        if (r < 0 || listen(p->lsock, 1) < 0) {
            close(p->lsock);
            p->lsock = -1;
            return EI_ERROR;
        }
    }
    p->opened = 1;
    pump_port(pt);
    return EI_NORMAL;
}

int D_StopPort(int pt)
{
    int e = check_port(pt);
    if (e)
        return e;
    PORT *p = &ports[pt];
    close_link(p);
    if (p->lsock >= 0)
        close(p->lsock);
    p->lsock = -1;
    p->opened = 0;
    return EI_NORMAL;
}

int D_StartDevice(int dv)
{
    int e = check_device(dv);
    if (e != EI_DEVICE_NOT_OPENED)
        return e ? e : EI_DEVICE_ALREADY_OPENED;
    if (!ports[devices[dv].port].opened)
        return EI_PORT_NOT_OPENED;
    devices[dv].opened = 1;
    pump();
    return EI_NORMAL;
}

int D_StopDevice(int dv)
{
    int e = check_device(dv);
    if (e)
        return e;
    PORT *p = &ports[devices[dv].port];
    if (p->selected)
        send_frame(p, 0xffff, 0, 0, SEPARATE_REQ, ++sysno, NULL, 0);
    p->selected = p->select_sent = 0;
    devices[dv].opened = 0;
    for (int i = 0; i < MAX_TRID; i++)
        if (trids[i].state != T_FREE && trids[i].dev == dv)
            free_trid(&trids[i]);
    return EI_NORMAL;
}

int D_CheckReady(int dv)
{
    if (check_device(dv))
        return EI_NOT_READY;
    PORT *p = &ports[devices[dv].port];
    return p->sock >= 0 && p->selected ? EI_NORMAL : EI_NOT_READY;
}

/* ---- transactions ---- */

int D_SendRequest(int dv, DSHMSG *m, int *trid)
{
    int e = check_device(dv);
    if (e)
        return e;
    PORT *p = &ports[devices[dv].port];
    if (!p->selected)
        return EI_SEND_FAIL;
    TRID *t = alloc_trid(dv);
    if (!t)
        return EI_TRID_BUSY;
    uint32_t sys = ++sysno;
    if (send_frame(p, devices[dv].devid, (m->wbit ? 0x80 : 0) | (m->s & 0x7f), m->f, 0, sys, m->buffer, m->length) < 0)
        return EI_SEND_FAIL;
    *trid = (int)(t - trids) + 1;
    if (m->wbit) {
        t->state = T_WAIT;
        t->sys = sys;
        t->deadline_ms = now_ms() + devices[dv].t3 * 1000LL;
    }
    return EI_NORMAL;
}

int D_SendResponse(DSHMSG *m, int trid)
{
    TRID *t = find_trid(trid);
    if (!t || t->state != T_IN)
        return EI_TRID_NOT_FOUND;
    DEVICE *v = &devices[t->dev];
    PORT *p = &ports[v->port];
    pump();
    int r = p->selected && send_frame(p, v->devid, (m->wbit ? 0x80 : 0) | (m->s & 0x7f), m->f, 0, t->sys,
                                      m->buffer, m->length) == 0;
    free_trid(t);
    return r ? EI_NORMAL : EI_SEND_FAIL;
}

int D_PollDevice(int dv, DSHMSG *m, int *trid)
{
    int e = check_device(dv);
    if (e)
        return e;
    TRID *best = NULL;
    for (int i = 0; i < MAX_TRID; i++) {
        TRID *t = &trids[i];
        if (t->dev == dv && !t->reported && (t->state == T_IN || t->state == T_REPLY)
            && (!best || t->seq < best->seq))
            best = t;
    }
    if (best) {
        best->reported = 1;
        *trid = (int)(best - trids) + 1;
        m->s = best->s;
        m->f = best->f;
        m->wbit = best->w;
        m->length = best->len;
        return best->state == T_IN ? EI_POLL_TRUE : EI_SEND_OK;
    }
    for (int i = 0; i < MAX_TRID; i++)
        if (trids[i].dev == dv && trids[i].state == T_WAIT && now_ms() >= trids[i].deadline_ms) {
            trids[i].state = T_TIMEOUT;
            *trid = i + 1;
            return EI_TR_TIMEOUT;
        }
    return EI_POLL_FALSE;
}

int D_Receive(int trid, DSHMSG *m)
{
    TRID *t = find_trid(trid);
    if (!t || (t->state != T_IN && t->state != T_REPLY))
        return EI_TRID_NOT_FOUND;
    if (m->length < t->len)
        return EI_MSG_SIZE_ERR;
    memcpy(m->buffer, t->body, t->len);
    m->s = t->s;
    m->f = t->f;
    m->wbit = t->w;
    m->length = t->len;
    return EI_NORMAL;
}

int D_FreeTrid(int trid)
{
    TRID *t = find_trid(trid);
    if (!t)
        return EI_TRID_NOT_FOUND;
    free_trid(t);
    return EI_NORMAL;
}

int D_GetDebugInfo(int item, int *value)
{
    int n = 0;
    if (item != AVAILABLE_TRID)
        return EI_ERROR;
    for (int i = 0; i < MAX_TRID; i++)
        n += trids[i].state == T_FREE;
    *value = n;
    return EI_NORMAL;
}

void D_GetSerialNo(char *buff)
{
    strcpy(buff, "dshdr2 stand-in (no serial number)");
}

/* ---- SECS-II items ---- */

/* Bytes per element of an item code; 0 for a list, -1 for an unknown code. */
static int item_width(int code)
{
    switch (code) {
    case ITEM_L: return 0;
    case 8: case 9: case 16: case 17: case 25: case 41: return 1;
    case 26: case 42: return 2;
    case 28: case 36: case 44: return 4;
    case 24: case 32: case 40: return 8;
    }
    return -1;
}

/* Copies n elements of w bytes, turning host order into big-endian or back. */
static void copy_swap(unsigned char *dst, const unsigned char *src, int n, int w)
{
    for (int i = 0; i < n; i++)
        for (int k = 0; k < w; k++)
#if __BYTE_ORDER__ == __ORDER_BIG_ENDIAN__
            dst[i * w + k] = src[i * w + k];
#else
            dst[i * w + k] = src[i * w + w - 1 - k];
#endif
}

int D_InitItemPut(DSHMSG *m)
{
    m->work = m->length;
    m->length = 0;
    return EI_NORMAL;
}

int D_PutItem(DSHMSG *m, int icode, const void *data, int n)
{
    int w = item_width(icode);
    if (w < 0 || n < 0)
        return EI_TYPE_ERR;
    long long bytes = icode == ITEM_L ? n : (long long)n * w;
    int nlb = bytes < 0x100 ? 1 : bytes < 0x10000 ? 2 : 3;
    long long body = icode == ITEM_L ? 0 : bytes;
    if (bytes > 0xffffff || m->length + 1 + nlb + body > m->work)
        return EI_MSG_SIZE_ERR;
    unsigned char *q = m->buffer + m->length;
    q[0] = (unsigned char)(icode << 2 | nlb);
    put_be(q + 1, (uint32_t)bytes, nlb);
    if (body > 0)
        copy_swap(q + 1 + nlb, data, n, w);
    m->length += (int32_t)(1 + nlb + body);
    return EI_NORMAL;
}

static void set_next(DSHMSG *m)
{
    m->next = m->work2 < m->length ? m->buffer[m->work2] >> 2 : ITEM_END;
}

int D_InitItemGet(DSHMSG *m)
{
    m->work2 = 0;
    set_next(m);
    return EI_NORMAL;
}

/* Reads the header of the item at the read position: its code, its length field and the header's
 * size. */
static int item_at(DSHMSG *m, int *code, int *len, int *hdr)
{
    int o = m->work2;
    if (o >= m->length)
        return EI_ITEM_POS_ERR;
    int nlb = m->buffer[o] & 3;
    if (nlb == 0 || o + 1 + nlb > m->length)
        return EI_MSG_FORMAT_ERR;
    *code = m->buffer[o] >> 2;
    *len = (int)get_be(m->buffer + o + 1, nlb);
    *hdr = 1 + nlb;
    int w = item_width(*code);
    if (w < 0 || (w > 0 && (o + *hdr + *len > m->length || *len % w)))
        return EI_MSG_FORMAT_ERR;
    return EI_NORMAL;
}

int D_GetItem(DSHMSG *m, int icode, void *data, int size)
{
    int code, len, hdr, e = item_at(m, &code, &len, &hdr);
    if (e) {
        m->work2 = m->length;
        set_next(m);
        return e;
    }
    int w = item_width(code);
    const unsigned char *src = m->buffer + m->work2 + hdr;
    m->work2 += hdr + (w > 0 ? len : 0);
    set_next(m);
    if (code != icode)
        return EI_TYPE_ERR;
    if (w == 0)
        return len;
    int n = (len < size ? len : size) / w;
    if (data && n > 0)
        copy_swap(data, src, n, w);
    return len / w;
}

int D_GetItemSize(DSHMSG *m, int icode, int maxcount)
{
    int code, len, hdr, e = item_at(m, &code, &len, &hdr);
    (void)maxcount;
    if (e)
        return e;
    if (code != icode)
        return EI_TYPE_ERR;
    return code == ITEM_L ? len : len / item_width(code);
}
