/*
 * Stand-in for the controllers on the Modbus bus (a device), built on libmodbus.
 *
 *   controllers --tcp PORT --slaves 1,2        Modbus TCP on 127.0.0.1:PORT
 *   controllers --rtu PATH --slaves 1,2        Modbus RTU on a pseudo-terminal linked at PATH
 *
 * It answers for the slave ids given (others stay silent), keeps 1000 holding registers each
 * (function 3 and 4 read them, 16 writes them) and reads lines on standard input:
 *   set SLAVE REGISTER values...              stores the values from REGISTER on
 *   event SLAVE FUNCTION REGISTER values...   sends that frame to the connected driver
 * Registers are numbered from 1, as the control numbers them (the wire address is one less).
 * Event frames are laid out as [slave][function][register hi lo][count hi lo][byte count][values].
 */
#define _GNU_SOURCE
#include <modbus.h>
#include <errno.h>
#include <fcntl.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/select.h>
#include <termios.h>
#include <unistd.h>

#define REGISTERS 1000
#define MAX_CLIENTS 16

static modbus_mapping_t *maps[248];
static modbus_t *ctx;
static int rtu, clients[MAX_CLIENTS], client_count, current = -1;

static int read_bytes(int fd, uint8_t *buf, int n)
{
    while (n > 0) {
        fd_set set;
        struct timeval tv = { 0, 200000 };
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

/* One RTU request from the line, or -1. Only the functions 3, 4, 6 and 16 are read whole. */
static int receive_rtu(int fd, uint8_t *req)
{
    if (read_bytes(fd, req, 2) != 0) return -1;
    int n = req[1] == 16 ? 5 : 4;
    if (read_bytes(fd, req + 2, n) != 0) return -1;
    if (req[1] == 16) {
        if (read_bytes(fd, req + 7, req[6]) != 0) return -1;
        n += req[6];
    }
    if (read_bytes(fd, req + 2 + n, 2) != 0) return -1;
    return 2 + n + 2;
}

static void answer(int fd)
{
    uint8_t req[MODBUS_RTU_MAX_ADU_LENGTH > MODBUS_TCP_MAX_ADU_LENGTH ? MODBUS_RTU_MAX_ADU_LENGTH : MODBUS_TCP_MAX_ADU_LENGTH];
    int len;
    modbus_set_socket(ctx, fd);
    if (rtu) {
        len = receive_rtu(fd, req);
        if (len < 0) { tcflush(fd, TCIFLUSH); return; }
    } else {
        len = modbus_receive(ctx, req);
        if (len == -1) {
            for (int i = 0; i < client_count; i++)
                if (clients[i] == fd) { close(fd); clients[i] = clients[--client_count]; }
            if (current == fd) current = client_count ? clients[client_count - 1] : -1;
            return;
        }
    }
    int slave = req[modbus_get_header_length(ctx) - 1];
    if (len <= 0 || slave >= 248 || !maps[slave]) return;   /* not one of ours: stay silent */
    current = fd;
    modbus_set_slave(ctx, slave);
    modbus_reply(ctx, req, len, maps[slave]);
    /* reads of function 4 see the same registers as function 3 */
    memcpy(maps[slave]->tab_input_registers, maps[slave]->tab_registers, REGISTERS * sizeof(uint16_t));
}

static void command(char *line)
{
    char *word = strtok(line, " \t\r\n");
    uint16_t values[256];
    int n = 0, event = word && !strcmp(word, "event");
    if (!word || (!event && strcmp(word, "set"))) return;
    char *s = strtok(NULL, " \t\r\n"), *f = event ? strtok(NULL, " \t\r\n") : "3", *r = strtok(NULL, " \t\r\n");
    if (!s || !f || !r) { fprintf(stderr, "controllers: %s SLAVE %sREGISTER values...\n", word, event ? "FUNCTION " : ""); return; }
    int slave = atoi(s), reg = atoi(r) - 1;
    for (char *v; n < 256 && (v = strtok(NULL, " \t\r\n")); ) values[n++] = (uint16_t)strtol(v, NULL, 0);
    if (slave < 0 || slave >= 248 || !maps[slave] || reg < 0 || reg + n > REGISTERS) {
        fprintf(stderr, "controllers: no such slave or register\n");
        return;
    }
    if (!event) {
        memcpy(maps[slave]->tab_registers + reg, values, n * sizeof(uint16_t));
        memcpy(maps[slave]->tab_input_registers + reg, values, n * sizeof(uint16_t));
        return;
    }
    if (current < 0) { fprintf(stderr, "controllers: no driver connected\n"); return; }
    uint8_t raw[7 + 2 * 256] = { slave, atoi(f), reg >> 8, reg & 0xFF, n >> 8, n & 0xFF, 2 * n };
    for (int i = 0; i < n; i++) { raw[7 + 2 * i] = values[i] >> 8; raw[8 + 2 * i] = values[i] & 0xFF; }
    modbus_set_socket(ctx, current);
    modbus_send_raw_request(ctx, raw, 7 + 2 * n);
}

int main(int argc, char **argv)
{
    const char *tcp_port = NULL, *rtu_path = NULL, *slaves = "1";
    int server = -1, keep_open = -1;
    char line[2048];
    int used = 0;
    signal(SIGPIPE, SIG_IGN);
    for (int i = 1; i + 1 < argc; i += 2) {
        if (!strcmp(argv[i], "--tcp")) tcp_port = argv[i + 1];
        else if (!strcmp(argv[i], "--rtu")) rtu_path = argv[i + 1];
        else if (!strcmp(argv[i], "--slaves")) slaves = argv[i + 1];
    }
    if (!tcp_port == !rtu_path) {
        fprintf(stderr, "usage: controllers (--tcp PORT | --rtu PATH) [--slaves 1,2,...]\n");
        return 2;
    }
    for (char *s = strtok(strdup(slaves), ","); s; s = strtok(NULL, ",")) {
        int id = atoi(s);
        if (id > 0 && id < 248) maps[id] = modbus_mapping_new(0, 0, REGISTERS, REGISTERS);
    }
    if (tcp_port) {
        ctx = modbus_new_tcp("127.0.0.1", atoi(tcp_port));
        server = modbus_tcp_listen(ctx, MAX_CLIENTS);
        if (server == -1) { perror("controllers: listen"); return 1; }
    } else {
        rtu = 1;
        int master = posix_openpt(O_RDWR | O_NOCTTY);
        struct termios tio;
        if (master == -1 || grantpt(master) || unlockpt(master)) { perror("controllers: pty"); return 1; }
        /* this end stays open, so the line keeps its settings while the driver reconnects */
        keep_open = open(ptsname(master), O_RDWR | O_NOCTTY);
        tcgetattr(keep_open, &tio);
        cfmakeraw(&tio);
        tcsetattr(keep_open, TCSANOW, &tio);
        unlink(rtu_path);
        if (symlink(ptsname(master), rtu_path)) { perror("controllers: link"); return 1; }
        ctx = modbus_new_rtu(rtu_path, 9600, 'N', 8, 1);
        current = master;
    }
    fprintf(stderr, "controllers: ready\n");
    for (int stdin_open = 1;;) {
        fd_set set;
        int top = 0;
        FD_ZERO(&set);
        if (stdin_open) FD_SET(0, &set);
        if (server >= 0) { FD_SET(server, &set); top = server; }
        if (rtu) { FD_SET(current, &set); top = current; }
        for (int i = 0; i < client_count; i++) { FD_SET(clients[i], &set); if (clients[i] > top) top = clients[i]; }
        if (select(top + 1, &set, NULL, NULL, NULL) < 0) continue;
        if (stdin_open && FD_ISSET(0, &set)) {
            /* whole lines only; stdio is not used, so no line waits in a buffer select can't see */
            int r = read(0, line + used, sizeof line - 1 - used);
            if (r <= 0) stdin_open = 0;
            else used += r;
            for (char *nl; (nl = memchr(line, '\n', used)); ) {
                *nl = 0;
                command(line);
                used -= nl + 1 - line;
                memmove(line, nl + 1, used);
            }
            if (used == sizeof line - 1) used = 0;
        }
        if (server >= 0 && FD_ISSET(server, &set) && client_count < MAX_CLIENTS) {
            int fd = modbus_tcp_accept(ctx, &server);
            if (fd >= 0) current = clients[client_count++] = fd;
        }
        if (rtu && FD_ISSET(current, &set)) answer(current);
        for (int i = client_count - 1; i >= 0; i--)
            if (i < client_count && FD_ISSET(clients[i], &set)) answer(clients[i]);
    }
}
