/*
 * Stand-in for the native Modbus driver modbusm.dll, and for the few Windows API calls of the
 * control (GetSystemTime, OutputDebugStringA, timeGetTime), for Mono on Linux. Built on libmodbus.
 * Only the members the control calls are here. UC.dll.config maps the decorated names to these.
 *
 * Settings (environment):
 *   MODBUSM_COM<n>  device path of serial port COM<n> (e.g. a pseudo-terminal)
 *   MODBUSM_MODEMS  modem names, separated by ';'
 *   MODBUSM_DIAL    where a modem call arrives: "host:port" (Modbus TCP) or a device path (RTU)
 */
#include <modbus.h>
#include <arpa/inet.h>
#include <errno.h>
#include <pthread.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/select.h>
#include <sys/time.h>
#include <time.h>
#include <unistd.h>

#define MAX_CONNECTIONS 16
#define MAX_WORDS 256
#define MAX_EVENTS 64
#define NO_ANSWER 1      /* nothing to read (no request answered, no event frame) */
#define NOT_CONNECTED 2  /* no such connection */
#define BUSY 3           /* a request is still running */

typedef struct { uint8_t SlaveId, CmdId; int16_t Address, Length; int32_t BaudRate; } ModbusMsg;
typedef struct { uint8_t Byte1, Byte2, Byte3, Byte4; int32_t Activated; } PasswordParams;
typedef struct {
    int32_t dwBaudRate; uint8_t bParity, bStopBits, bDataBits;
    int16_t handshake_RTS, handshake_DTR; int32_t RTS_Delay;
} SerialConfig;
typedef struct { char PhoneNumber[50]; int32_t hWnd, ConnectMsg; int16_t Protocol; int32_t Timeout; } DialParams;
typedef struct { uint16_t SYear, SMonth, SDayOfWeek, SDay, SHour, SMinute, SSecond, SMilliseconds; } SystemTime;
typedef void (*Callback)(void);

typedef struct { ModbusMsg msg; int n; uint16_t data[MAX_WORDS]; } Frame;

typedef struct {
    int used, closing, busy, has_answer, listening, timeout_ms;
    modbus_t *ctx;
    char path[256];         /* the device of a serial link, "" for TCP */
    Callback callback;
    Frame request;          /* the request running, then its answer */
    int result;
    Frame events[MAX_EVENTS];
    int event_count;
    pthread_t reader;
    pthread_mutex_t lock;
} Connection;

/* The control calls from several threads (a timer may close a link while a reconnect closes it
 * too): slots are taken and given back under this lock, and a closing link takes no request. */
static pthread_mutex_t table = PTHREAD_MUTEX_INITIALIZER;
static Connection connections[MAX_CONNECTIONS + 1];
static int debug_level;
static char call_state[64] = "Idle";

static void trace(const char *fmt, ...) __attribute__((format(printf, 1, 2)));
static void trace(const char *fmt, ...)
{
    va_list ap;
    if (debug_level <= 0) return;
    va_start(ap, fmt);
    flockfile(stderr);   /* one whole line, whatever other threads write */
    fprintf(stderr, "modbusm: ");
    vfprintf(stderr, fmt, ap);
    fprintf(stderr, "\n");
    funlockfile(stderr);
    va_end(ap);
}

static Connection *get(int id)
{
    if (id < 1 || id > MAX_CONNECTIONS || !connections[id].used || connections[id].closing) return NULL;
    return &connections[id];
}

static int add_connection(modbus_t *ctx, int timeout_ms, const char *path)
{
    pthread_mutex_lock(&table);
    for (int id = 1; id <= MAX_CONNECTIONS; id++) {
        Connection *c = &connections[id];
        if (c->used) continue;
        memset(c, 0, sizeof *c);
        pthread_mutex_init(&c->lock, NULL);
        c->used = 1;
        c->ctx = ctx;
        c->timeout_ms = timeout_ms > 0 ? timeout_ms : 1000;
        snprintf(c->path, sizeof c->path, "%s", path);
        pthread_mutex_unlock(&table);
        return id;
    }
    pthread_mutex_unlock(&table);
    modbus_close(ctx);
    modbus_free(ctx);
    return -1;
}

static modbus_t *open_rtu(const char *path, int baud, char parity, int data_bits, int stop_bits)
{
    modbus_t *ctx = modbus_new_rtu(path, baud > 0 ? baud : 9600, parity, data_bits > 0 ? data_bits : 8,
                                   stop_bits > 0 ? stop_bits : 1);
    if (ctx && modbus_connect(ctx) == -1) { modbus_free(ctx); ctx = NULL; }
    return ctx;
}

static modbus_t *open_tcp(const char *host, int port)
{
    modbus_t *ctx = modbus_new_tcp(host, port);
    if (ctx && modbus_connect(ctx) == -1) { modbus_free(ctx); ctx = NULL; }
    /* a link broken by the controllers is opened again on the next request */
    if (ctx) modbus_set_error_recovery(ctx, MODBUS_ERROR_RECOVERY_LINK);
    return ctx;
}

static char parity_letter(int parity) { return parity == 1 ? 'O' : parity == 2 ? 'E' : 'N'; }

int Get_Modbus_DLL_Revision(void) { return 1; }

void setDebugLevel(int level) { debug_level = level; trace("setDebugLevel %d", level); }

int ConnectDDS(uint32_t ip, int port, int timeout, SerialConfig *cfg, int protocol, PasswordParams *pwd)
{
    modbus_t *ctx;
    const char *path = "";
    if (ip != 0) {
        struct in_addr a = { ip };
        ctx = open_tcp(inet_ntoa(a), port);
        trace("ConnectDDS tcp %s:%d timeout %d -> %s", inet_ntoa(a), port, timeout, ctx ? "open" : "failed");
    } else {
        char name[32];
        snprintf(name, sizeof name, "MODBUSM_COM%d", port);
        path = getenv(name);
        if (!path || !cfg) return -1;
        ctx = open_rtu(path, cfg->dwBaudRate, parity_letter(cfg->bParity), cfg->bDataBits, cfg->bStopBits);
        trace("ConnectDDS COM%d (%s) %d %c %d %d timeout %d -> %s", port, path, cfg->dwBaudRate,
              parity_letter(cfg->bParity), cfg->bDataBits, cfg->bStopBits, timeout, ctx ? "open" : "failed");
    }
    if (pwd) trace("ConnectDDS password %02X %02X %02X %02X activated %d", pwd->Byte1, pwd->Byte2, pwd->Byte3, pwd->Byte4, pwd->Activated);
    return ctx ? add_connection(ctx, timeout, path) : -1;
}

static void stop_events(Connection *c);

int16_t CloseConnection(int id)
{
    pthread_mutex_lock(&table);
    Connection *c = get(id);
    if (c) {
        pthread_mutex_lock(&c->lock);
        c->closing = 1;
        pthread_mutex_unlock(&c->lock);
    }
    pthread_mutex_unlock(&table);
    if (!c) return 0;
    stop_events(c);
    while (c->busy) usleep(1000);
    trace("CloseConnection %d", id);
    modbus_close(c->ctx);
    modbus_free(c->ctx);
    pthread_mutex_lock(&table);
    c->used = 0;
    pthread_mutex_unlock(&table);
    return 0;
}

int setTimeout(int id, int timeout)
{
    Connection *c = get(id);
    if (!c) return NOT_CONNECTED;
    c->timeout_ms = timeout > 0 ? timeout : 1;
    return 0;
}

int16_t setSerialCfg(int id, SerialConfig *cfg)
{
    Connection *c = get(id);
    trace("setSerialCfg %d: %d %c %d %d", id, cfg->dwBaudRate, parity_letter(cfg->bParity), cfg->bDataBits, cfg->bStopBits);
    if (!c) return NOT_CONNECTED;
    if (!c->path[0]) return 0;   /* not a serial link */
    pthread_mutex_lock(&c->lock);
    int free_link = !c->busy && !c->listening && !c->closing;
    if (free_link) c->busy = 1;
    pthread_mutex_unlock(&c->lock);
    if (!free_link) return BUSY;
    /* libmodbus keeps the serial settings it was created with: reopen the device with the new ones */
    modbus_t *ctx = open_rtu(c->path, cfg->dwBaudRate, parity_letter(cfg->bParity), cfg->bDataBits, cfg->bStopBits);
    if (ctx) {
        modbus_close(c->ctx);
        modbus_free(c->ctx);
        c->ctx = ctx;
    }
    c->busy = 0;
    return ctx ? 0 : 1;
}

int setPassword(int id, PasswordParams *pwd)
{
    trace("setPassword %d: %02X %02X %02X %02X activated %d", id, pwd->Byte1, pwd->Byte2, pwd->Byte3, pwd->Byte4, pwd->Activated);
    return get(id) ? 0 : NOT_CONNECTED;
}

void SetCallback(int id, Callback callback)
{
    Connection *c = get(id);
    if (c) c->callback = callback;
}

static void notify(Callback callback) { if (callback) callback(); }

static void *run_request(void *arg)
{
    Connection *c = arg;
    ModbusMsg *m = &c->request.msg;
    int rc;
    Callback callback;
    modbus_set_slave(c->ctx, m->SlaveId);
    modbus_set_response_timeout(c->ctx, c->timeout_ms / 1000, (c->timeout_ms % 1000) * 1000);
    switch (m->CmdId) {
    case 3: rc = modbus_read_registers(c->ctx, m->Address - 1, m->Length, c->request.data); break;
    case 4: rc = modbus_read_input_registers(c->ctx, m->Address - 1, m->Length, c->request.data); break;
    case 16: rc = modbus_write_registers(c->ctx, m->Address - 1, m->Length, c->request.data); break;
    default: rc = -1; errno = EINVAL;
    }
    pthread_mutex_lock(&c->lock);
    c->result = rc == -1 ? (errno > 0 ? errno : NO_ANSWER) : 0;
    c->request.n = rc == -1 ? 0 : m->CmdId == 16 ? 0 : rc;
    if (rc == -1) modbus_flush(c->ctx);
    c->has_answer = 1;
    trace("answer slave %d function %d address %d: result %d, %d words", m->SlaveId, m->CmdId, m->Address, c->result, c->request.n);
    /* once busy is cleared the slot may be closed and taken again */
    callback = c->callback;
    c->busy = 0;
    pthread_mutex_unlock(&c->lock);
    notify(callback);
    return NULL;
}

static int start_request(int id, const ModbusMsg *msg, const int16_t *data)
{
    Connection *c = get(id);
    pthread_t t;
    if (!c) return NOT_CONNECTED;
    pthread_mutex_lock(&c->lock);
    if (c->busy || c->listening || c->closing) { pthread_mutex_unlock(&c->lock); return BUSY; }
    c->busy = 1;
    c->has_answer = 0;
    c->request.msg = *msg;
    if (c->request.msg.Length > MAX_WORDS) c->request.msg.Length = MAX_WORDS;
    if (data) memcpy(c->request.data, data, c->request.msg.Length * sizeof(uint16_t));
    pthread_mutex_unlock(&c->lock);
    if (pthread_create(&t, NULL, run_request, c) != 0) { c->busy = 0; return BUSY; }
    pthread_detach(t);
    return 0;
}

int PollMODBUS(int id, ModbusMsg *msg)
{
    trace("PollMODBUS %d: slave %d function %d address %d length %d", id, msg->SlaveId, msg->CmdId, msg->Address, msg->Length);
    return start_request(id, msg, NULL);
}

int WriteMODBUS(int id, ModbusMsg *msg, int16_t *data)
{
    trace("WriteMODBUS %d: slave %d function %d address %d length %d baud rate %d", id, msg->SlaveId, msg->CmdId,
          msg->Address, msg->Length, msg->BaudRate);
    return start_request(id, msg, data);
}

int MODBUSResponse(int id, ModbusMsg *msg, int16_t *data, int16_t *size)
{
    Connection *c = get(id);
    Frame f;
    int result;
    if (!c) return NOT_CONNECTED;
    pthread_mutex_lock(&c->lock);
    if (c->event_count > 0) {
        f = c->events[0];
        memmove(c->events, c->events + 1, --c->event_count * sizeof(Frame));
        result = 0;
    } else if (c->has_answer) {
        f = c->request;
        result = c->result;
    } else {
        pthread_mutex_unlock(&c->lock);
        *size = 0;
        return NO_ANSWER;
    }
    pthread_mutex_unlock(&c->lock);
    *msg = f.msg;
    if (f.n < *size) *size = f.n;
    memcpy(data, f.data, *size * sizeof(int16_t));
    return result;
}

/* Reads n bytes, waiting at most timeout_ms for each; 0 when all came. */
static int read_bytes(int fd, uint8_t *buf, int n, int timeout_ms)
{
    while (n > 0) {
        fd_set set;
        struct timeval tv = { timeout_ms / 1000, (timeout_ms % 1000) * 1000 };
        FD_ZERO(&set);
        FD_SET(fd, &set);
        if (select(fd + 1, &set, NULL, NULL, &tv) <= 0) return -1;
        int r = read(fd, buf, n);
        if (r <= 0) return -1;
        buf += r;
        n -= r;
    }
    return 0;
}

/*
 * Event mode: the controllers send frames on their own, laid out as
 * [slave][function][register hi lo][count hi lo][byte count][values...], in an MBAP header over
 * TCP and with a CRC over RTU. Each one is queued and called back.
 */
static void *read_events(void *arg)
{
    Connection *c = arg;
    int fd = modbus_get_socket(c->ctx), tcp = !c->path[0];
    uint8_t buf[6 + 7 + 2 * MAX_WORDS + 2];
    while (c->listening) {
        int header = tcp ? 6 : 0, rc;
        rc = read_bytes(fd, buf, 1, 100);
        if (rc != 0) continue;
        if (read_bytes(fd, buf + 1, header + 6, 500) != 0) continue;
        uint8_t *p = buf + header;
        int count = (p[4] << 8) | p[5];
        if (count > MAX_WORDS || read_bytes(fd, p + 7, 2 * count + (tcp ? 0 : 2), 500) != 0) continue;
        Frame f = { { p[0], p[1], (int16_t)(((p[2] << 8) | p[3]) + 1), (int16_t)count, 0 }, count, { 0 } };
        for (int i = 0; i < count; i++) f.data[i] = (p[7 + 2 * i] << 8) | p[8 + 2 * i];
        trace("event slave %d function %d address %d, %d words", f.msg.SlaveId, f.msg.CmdId, f.msg.Address, count);
        pthread_mutex_lock(&c->lock);
        if (c->event_count < MAX_EVENTS) c->events[c->event_count++] = f;
        Callback callback = c->callback;
        pthread_mutex_unlock(&c->lock);
        notify(callback);
    }
    return NULL;
}

int StartEventMode(int id)
{
    Connection *c = get(id);
    if (!c) return NOT_CONNECTED;
    pthread_mutex_lock(&c->lock);
    int start = !c->listening && !c->busy && !c->closing, pending = c->event_count;
    if (start) {
        c->listening = 1;
        c->has_answer = 0;
        pthread_create(&c->reader, NULL, read_events, c);
    }
    pthread_mutex_unlock(&c->lock);
    if (!start && !c->listening) return BUSY;
    if (start) trace("StartEventMode %d", id);
    if (pending) notify(c->callback);
    return 0;
}

/* Only the caller that ends the listening joins its reader. */
static void stop_events(Connection *c)
{
    pthread_mutex_lock(&c->lock);
    int stop = c->listening;
    c->listening = 0;
    pthread_mutex_unlock(&c->lock);
    if (!stop) return;
    trace("StopEventMode %d", (int)(c - connections));
    pthread_join(c->reader, NULL);
    pthread_mutex_lock(&c->lock);
    c->has_answer = 0;
    c->event_count = 0;
    pthread_mutex_unlock(&c->lock);
    notify(c->callback);
}

int StopEventMode(int id)
{
    Connection *c = get(id);
    if (!c) return NOT_CONNECTED;
    stop_events(c);
    return 0;
}

/* Modems: the names in MODBUSM_MODEMS; a call reaches the controllers at MODBUSM_DIAL. */
static int modem_name(int index, char *out, int len)
{
    const char *names = getenv("MODBUSM_MODEMS");
    if (!names) return -1;
    for (int i = 0; *names; i++) {
        const char *end = strchr(names, ';');
        int n = end ? end - names : (int)strlen(names);
        if (i == index) {
            if (out && len > 0) { snprintf(out, len, "%.*s", n, names); }
            return n;
        }
        if (!end) break;
        names = end + 1;
    }
    return -1;
}

int NumberOfLineDevices(void)
{
    int n = 0;
    while (modem_name(n, NULL, 0) >= 0) n++;
    return n;
}

int GetLineDeviceName(int16_t device, char *buf, int len)
{
    return modem_name(device, buf, len) >= 0 ? 0 : -1;
}

int DialCall(int device, DialParams *params)
{
    const char *to = getenv("MODBUSM_DIAL");
    char name[64] = "";
    modbus_t *ctx = NULL;
    const char *colon = to ? strrchr(to, ':') : NULL;
    modem_name(device, name, sizeof name);
    if (device >= 0 && name[0] && to) {
        if (colon) {
            char host[64];
            snprintf(host, sizeof host, "%.*s", (int)(colon - to), to);
            ctx = open_tcp(host, atoi(colon + 1));
        } else {
            ctx = open_rtu(to, 9600, 'N', 8, 1);
        }
    }
    trace("DialCall %d (%s) number %.50s -> %s", device, name, params->PhoneNumber, ctx ? "connected" : "failed");
    snprintf(call_state, sizeof call_state, "%s", ctx ? "Connected!" : "Idle");
    return ctx ? add_connection(ctx, params->Timeout, colon ? "" : to) : -1;
}

void GetCallState(char *buf, int len)
{
    if (len > 0) snprintf(buf, len + 1, "%s", call_state);
}

void AbortTheCall(int id)
{
    trace("AbortTheCall %d", id);
    snprintf(call_state, sizeof call_state, "%s", "Idle");
}

/* The Windows API calls of the control. */
void GetSystemTime(SystemTime *t)
{
    struct timespec ts;
    struct tm tm;
    clock_gettime(CLOCK_REALTIME, &ts);
    gmtime_r(&ts.tv_sec, &tm);
    t->SYear = tm.tm_year + 1900; t->SMonth = tm.tm_mon + 1; t->SDayOfWeek = tm.tm_wday; t->SDay = tm.tm_mday;
    t->SHour = tm.tm_hour; t->SMinute = tm.tm_min; t->SSecond = tm.tm_sec; t->SMilliseconds = ts.tv_nsec / 1000000;
}

void OutputDebugStringA(const char *s) { fputs(s, stderr); }

uint32_t timeGetTime(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec * 1000u + ts.tv_nsec / 1000000;
}
