/*
 * Stand-in for USB2GPIOv2.dll, the native driver of the USB-to-GPIO (USB2GPIO2) board, and for the
 * board behind it. Built with gcc as libUSB2GPIOv2.so; it exports every entry point the C# code
 * declares (Communication.cs and the *_Commands.cs files in 009_CALTERIX/src/USB2GPIO2) plus
 * USB2GPIO_LoadLibrary, the target of the Mono <dllmap> that replaces kernel32.dll!LoadLibrary.
 *
 * It simulates one board (none when the environment variable USB2GPIO_BOARDS is "0"):
 * - settings (PEC, bus speed, clock low timeout, pull-ups, alert interrupt, control lines, name)
 *   that are loaded from a simulated flash when the board powers up or leaves DFU mode; erasing
 *   the flash (key 0xA5A5) restores the factory settings. In DFU mode every call on the handle
 *   fails until the board is closed and opened again. Sys_LogEnable logs calls to USB2GPIOv2.log.
 * - a clock-low stretch (SMBus_SimulateClocklowstretching) holds SCL low for that long; SMBus
 *   transfers wait for it, or fail when it outlasts the clock low timeout;
 * - a bus on which every 7-bit address is a register device: each (address, command) holds a byte
 *   string that SMBus, PMBus, I2C and burst writes set and reads return. I2C writes set the
 *   device's register pointer to their first byte; I2C and burst reads read from that register.
 *   A device whose STATUS_BYTE (0x78) is nonzero asserts SMBALERT until it answers the ARA.
 *   PMBus PAGE_PLUS_WRITE (block write to 0x05: page, command, data) keeps the data per (address,
 *   page, command); PAGE_PLUS_READ (block process call to 0x06 with page, command) returns it.
 * - script, transfer and receive-FIFO memories and a script engine. A script is a list of 3-byte
 *   frames [op][address][count]: op 1 writes count bytes taken in turn from transfer memory (an I2C
 *   write), 2 reads count bytes into the receive FIFO, 3 pauses, 0 ends. A read that does not fit
 *   in the receive FIFO halts the script at that frame; resume retries it, resume-from-next-frame
 *   skips it.
 * - a bus-monitor FIFO that records every transfer as a text line, e.g. "S 50 W 10 34 12 P".
 * Status codes: 0 success, negative values are errors (texts in errtext()). Output strings are
 * always NUL-terminated, also on failure, since the C# reads them before it checks the status.
 */
#include <dlfcn.h>
#include <pthread.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

#define API __attribute__((visibility("default")))
#define RET(x) return logret(__func__, (x))
#define CHECK(h) do { int st_ = check(h); if (st_) RET(st_); } while (0)
#define CHK(h) do { int st_ = check(h); if (st_) return st_; } while (0)

enum { OK = 0, E_NODEV = -1, E_HANDLE = -2, E_PARAM = -3, E_BUSY = -4, E_DFU = -5, E_TIMEOUT = -6,
       E_OVERFLOW = -7, E_KEY = -8, E_STATE = -9, E_MONSTATE = -10, E_GROUP = -11, E_NACK = -12,
       E_FRAME = -13 };

static const char *errtext(int c)
{
    switch (c) {
    case OK: return "Success";
    case E_NODEV: return "Error: USB2GPIO board not found";
    case E_HANDLE: return "Error: invalid device handle";
    case E_PARAM: return "Error: invalid parameter";
    case E_BUSY: return "Error: device already open";
    case E_DFU: return "Error: board is in DFU mode";
    case E_TIMEOUT: return "Error: clock low timeout";
    case E_OVERFLOW: return "Error: buffer overflow";
    case E_KEY: return "Error: invalid erase key";
    case E_STATE: return "Error: invalid script state";
    case E_MONSTATE: return "Error: invalid bus monitor state";
    case E_GROUP: return "Error: invalid group command record";
    case E_NACK: return "Error: no device acknowledged";
    case E_FRAME: return "Error: invalid script frame";
    }
    return NULL;
}

#define ERASE_KEY 0xA5A5
#define BOARD_RAM 4096
#define MON_SIZE 4096

typedef struct { int pec, speed, timeout_ms, pullups, alert_irq, ctrl_lines; char name[21]; } settings_t;
static const settings_t factory = { 0, 0, 25, 0x00, 0, 0x00, "USB2GPIO2" };
static settings_t cur, flash = { 0, 0, 25, 0x00, 0, 0x00, "USB2GPIO2" };
static int handle_open, next_handle = 1, powered, dfu, bsl, logging;
static double scl_low_until;

typedef struct { uint8_t set, len; uint8_t d[255]; } reg_t;
static reg_t regs[128][256];
static uint8_t ptrs[128], present[128], ara_done[128];
static struct { uint8_t used, a, c, e, d[2]; } ext[1024];
/* PMBus PAGE_PLUS_WRITE (0x05) / PAGE_PLUS_READ (0x06): values kept per (address, page, command) */
static struct { uint8_t used, a, p, c, len, d[255]; } pplus[256];

static int pplus_find(int a, int p, int c, int add)
{
    for (int i = 0; i < 256; i++)
        if (pplus[i].used && pplus[i].a == a && pplus[i].p == p && pplus[i].c == c) return i;
    if (add)
        for (int i = 0; i < 256; i++)
            if (!pplus[i].used) { pplus[i].used = 1; pplus[i].a = a; pplus[i].p = p; pplus[i].c = c; return i; }
    return -1;
}

static pthread_mutex_t mon_lock = PTHREAD_MUTEX_INITIALIZER;
static int mon_on, mon_stopping, mon_min, mon_polls, mon_count;
static double mon_timeout_us, mon_first;
static char mon_fifo[MON_SIZE];

static int msize[3] = { 1024, 1024, 1024 }, mlen[3];
static uint8_t mem[3][BOARD_RAM];
static char script_name[33];
enum { S_IDLE, S_RUNNING, S_PAUSED, S_STOPPED, S_COMPLETED, S_HALT_FIFO, S_HALT_FRAME };
static int sstate, sframe, xfer_pos;
static uint8_t rdbuf[BOARD_RAM];
static int rdcount, rdindex, rdmax = 255;

static double now_us(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec * 1e6 + t.tv_nsec / 1e3;
}

static int logret(const char *fn, int st)
{
    if (logging) {
        FILE *f = fopen("USB2GPIOv2.log", "a");
        if (f) { fprintf(f, "%s -> %d%s%s\n", fn, st, st ? " " : "", st && errtext(st) ? errtext(st) : ""); fclose(f); }
    }
    return st;
}

static int boards(void)
{
    const char *e = getenv("USB2GPIO_BOARDS");
    return e && strcmp(e, "0") == 0 ? 0 : 1;
}

static int check(int h)
{
    if (!handle_open || h != handle_open) return E_HANDLE;
    return dfu ? E_DFU : OK;
}

/* UTF-16 (the C# CharSet.Unicode strings) to UTF-8; fails when longer than max bytes. */
static int utf16_to_utf8(const uint16_t *s, char *out, int max)
{
    int n = 0;
    for (; s && *s; s++) {
        uint32_t c = *s;
        if (c >= 0xD800 && c < 0xDC00 && s[1] >= 0xDC00 && s[1] < 0xE000) { c = 0x10000 + ((c - 0xD800) << 10) + (s[1] - 0xDC00); s++; }
        char b[4]; int k;
        if (c < 0x80) { b[0] = c; k = 1; }
        else if (c < 0x800) { b[0] = 0xC0 | c >> 6; b[1] = 0x80 | (c & 0x3F); k = 2; }
        else if (c < 0x10000) { b[0] = 0xE0 | c >> 12; b[1] = 0x80 | (c >> 6 & 0x3F); b[2] = 0x80 | (c & 0x3F); k = 3; }
        else { b[0] = 0xF0 | c >> 18; b[1] = 0x80 | (c >> 12 & 0x3F); b[2] = 0x80 | (c >> 6 & 0x3F); b[3] = 0x80 | (c & 0x3F); k = 4; }
        if (n + k > max) return E_PARAM;
        memcpy(out + n, b, k); n += k;
    }
    out[n] = 0;
    return OK;
}

/* ---- bus monitor ---- */
static void mon_put(const char *fmt, ...)
{
    char line[4200];
    va_list ap;
    va_start(ap, fmt);
    int n = vsnprintf(line, sizeof line, fmt, ap);
    va_end(ap);
    if (n > (int)sizeof line - 1) n = sizeof line - 1;
    pthread_mutex_lock(&mon_lock);
    if (mon_on && mon_count + n <= MON_SIZE) {
        if (mon_count == 0) mon_first = now_us();
        memcpy(mon_fifo + mon_count, line, n);
        mon_count += n;
    }
    pthread_mutex_unlock(&mon_lock);
}

static uint8_t crc8(uint8_t crc, uint8_t b)
{
    crc ^= b;
    for (int i = 0; i < 8; i++) crc = crc & 0x80 ? (uint8_t)(crc << 1 ^ 0x07) : (uint8_t)(crc << 1);
    return crc;
}

/* Records one transfer: an optional write phase, an optional read phase, PEC when SMBus PEC is on. */
static void mon_xfer(int a, const uint8_t *w, int nw, int rd, const uint8_t *r, int nr, int smbus)
{
    if (!mon_on) return;
    char s[1024]; int n = 0; uint8_t crc = 0;
    if (nw > 0 || !rd) {
        n += sprintf(s + n, "S %02X W", a); crc = crc8(crc, a << 1);
        for (int i = 0; i < nw && n < 900; i++) { n += sprintf(s + n, " %02X", w[i]); crc = crc8(crc, w[i]); }
    }
    if (rd) {
        n += sprintf(s + n, "%s%02X R", nw > 0 ? " Sr " : "S ", a); crc = crc8(crc, a << 1 | 1);
        for (int i = 0; i < nr && n < 900; i++) { n += sprintf(s + n, " %02X", r[i]); crc = crc8(crc, r[i]); }
    }
    if (smbus && cur.pec && (nw > 0 || nr > 0)) n += sprintf(s + n, " PEC %02X", crc);
    mon_put("%s P\n", s);
}

/* ---- the simulated bus ---- */
/* Waits out a clock-low stretch; fails when it outlasts the SMBus clock low timeout. */
static int bus_begin(void)
{
    double left = scl_low_until - now_us();
    if (left <= 0) return OK;
    if (left > cur.timeout_ms * 1000.0) return E_TIMEOUT;
    usleep((useconds_t)left);
    return OK;
}

static void reg_write(int a, int c, const uint8_t *d, int n)
{
    reg_t *r = &regs[a][c & 0xFF];
    r->set = 1; r->len = n; memcpy(r->d, d, n);
    present[a] = 1;
    if ((c & 0xFF) == 0x78) ara_done[a] = 0;
}

/* Copies n bytes of the register (zero past its length) and returns its length. */
static int reg_read(int a, int c, uint8_t *out, int n)
{
    reg_t *r = &regs[a][c & 0xFF];
    for (int i = 0; i < n; i++) out[i] = i < r->len ? r->d[i] : 0;
    return r->len;
}

static uint64_t reg_value(int a, int c, int n)
{
    uint8_t b[8]; uint64_t v = 0;
    reg_read(a, c, b, n);
    for (int i = n - 1; i >= 0; i--) v = v << 8 | b[i];
    return v;
}

static int smbus_write(int h, int a, int c, uint64_t v, int n)
{
    CHK(h);
    if (a < 0 || a > 127 || c < 0 || c > 255) return E_PARAM;
    int st = bus_begin(); if (st) return st;
    uint8_t b[9]; b[0] = c;
    for (int i = 0; i < n; i++) b[i + 1] = v >> (8 * i);
    reg_write(a, c, b + 1, n);
    ptrs[a] = c;
    mon_xfer(a, b, n + 1, 0, NULL, 0, 1);
    return OK;
}

static int smbus_read(int h, int a, int c, uint64_t *v, int n)
{
    CHK(h);
    if (a < 0 || a > 127 || c < 0 || c > 255) return E_PARAM;
    int st = bus_begin(); if (st) return st;
    uint8_t cmd = c, b[8];
    reg_read(a, c, b, n);
    *v = reg_value(a, c, n);
    ptrs[a] = c;
    mon_xfer(a, &cmd, 1, 1, b, n, 1);
    return OK;
}

/* I2C write: the first byte selects the register, the rest is its new content. */
static int i2c_write(int a, const uint8_t *d, int n)
{
    if (n > 0) {
        ptrs[a] = d[0];
        if (n > 1) reg_write(a, d[0], d + 1, n - 1);
    }
    mon_xfer(a, d, n, 0, NULL, 0, 0);
    return n;
}

static void i2c_read(int a, uint8_t *out, int n, int after_write, const uint8_t *w, int nw)
{
    reg_read(a, ptrs[a], out, n);
    mon_xfer(a, w, after_write ? nw : 0, 1, out, n, 0);
}

/* ---- loader and system ---- */
API void *USB2GPIO_LoadLibrary(const char *path) { return dlopen(path, RTLD_NOW | RTLD_LOCAL); }

API int Sys_GetUSB2GPIODLLVersion(char *ver, char *tm, char *date)
{
    snprintf(ver, 30, "2.0.0 (stand-in)"); snprintf(tm, 20, "%s", __TIME__); snprintf(date, 20, "%s", __DATE__);
    RET(OK);
}

API int Sys_GetUSB2GPIOBoardFirmwareId(int h, char *id, char *tm, char *date)
{
    id[0] = tm[0] = date[0] = 0;
    CHECK(h);
    snprintf(id, 30, "FW v1.2.3"); snprintf(tm, 20, "%s", __TIME__); snprintf(date, 20, "%s", __DATE__);
    RET(OK);
}

API int Sys_FindUSB2GPIOControllers(int *n) { *n = boards(); RET(OK); }

API int Sys_GetDeviceInfo(int idx, char *info)
{
    info[0] = 0;
    if (idx < 1 || idx > boards()) RET(E_NODEV);
    snprintf(info, 200, "USB2GPIO2 board, serial SIM00001, name \"%s\", firmware v1.2.3%s%s%s",
             powered ? cur.name : flash.name, dfu ? ", DFU mode" : "", bsl ? ", PAMB BSL enabled" : "",
             handle_open ? ", open" : "");
    RET(OK);
}

API int Sys_Open(int idx)
{
    if (idx < 1 || idx > boards()) RET(E_NODEV);
    if (handle_open) RET(E_BUSY);
    if (!powered || dfu) { cur = flash; powered = 1; dfu = 0; bsl = 0; }
    handle_open = next_handle++;
    return logret(__func__, handle_open);
}

API int Sys_Close(int h)
{
    if (!handle_open || h != handle_open) RET(E_HANDLE);
    handle_open = 0;
    pthread_mutex_lock(&mon_lock); mon_on = 0; mon_count = 0; pthread_mutex_unlock(&mon_lock);
    RET(OK);
}

API int Sys_SetUSB2GPIOBoardName(int h, const uint16_t *name)
{
    CHECK(h);
    char s[21];
    if (utf16_to_utf8(name, s, 20)) RET(E_PARAM);
    strcpy(cur.name, s);
    RET(OK);
}

API int Sys_GetUSB2GPIOBoardName(int h, char *name) { name[0] = 0; CHECK(h); snprintf(name, 21, "%s", cur.name); RET(OK); }
API int Sys_SetToDFUMode(int h) { CHECK(h); dfu = 1; RET(OK); }
API int Sys_EnablePAMBBSL(int h) { CHECK(h); bsl = 1; RET(OK); }

API int Sys_EraseFlash(int h, int key)
{
    CHECK(h);
    if (key != ERASE_KEY) RET(E_KEY);
    flash = factory;
    RET(OK);
}

API int Sys_SetPullUpResistorConfig(int h, int mask, int value)
{
    CHECK(h);
    if (mask < 0 || mask > 0xFF || value < 0 || value > 0xFF) RET(E_PARAM);
    cur.pullups = (cur.pullups & ~mask) | (value & mask);
    RET(OK);
}

API int Sys_GetPullUpResistorConfig(int h, int mask, int *value)
{
    CHECK(h);
    if (mask < 0 || mask > 0xFF) RET(E_PARAM);
    *value = cur.pullups & mask;
    RET(OK);
}

API int Sys_SaveConfigurationsToFlash(int h) { CHECK(h); flash = cur; RET(OK); }

API int Sys_GetConfigurationsfromFlash(int h, int *pec, int *speed, int *timeout, int *pullups, int *alert, int *ctrl, char *name)
{
    name[0] = 0;
    CHECK(h);
    *pec = flash.pec; *speed = flash.speed; *timeout = flash.timeout_ms; *pullups = flash.pullups;
    *alert = flash.alert_irq; *ctrl = flash.ctrl_lines; snprintf(name, 21, "%s", flash.name);
    RET(OK);
}

API int Sys_LogEnable(int enable) { logging = enable != 0; RET(OK); }

API int Sys_GetErrorStatusMessage(int code, char *text)
{
    const char *t = errtext(code);
    if (!t) return E_PARAM;
    snprintf(text, 100, "%s", t);
    return OK;
}

/* ---- I2C and burst I2C ---- */
API int Sys_I2CWrite(int h, int a, const uint8_t *d, int n)
{
    CHECK(h);
    if (a < 0 || a > 127 || n < 0 || n > 255) RET(E_PARAM);
    i2c_write(a, d, n);
    RET(OK);
}

API int Sys_I2CRead(int h, int a, uint8_t *out, int n)
{
    CHECK(h);
    if (a < 0 || a > 127 || n < 0 || n > 255) RET(E_PARAM);
    i2c_read(a, out, n, 0, NULL, 0);
    RET(OK);
}

API int Sys_I2CWriteRead(int h, int a, const uint8_t *w, uint8_t *r, int nw, int nr)
{
    CHECK(h);
    if (a < 0 || a > 127 || nw < 0 || nw > 255 || nr < 0 || nr > 255) RET(E_PARAM);
    if (nw > 0) ptrs[a] = w[0];
    if (nw > 1) reg_write(a, w[0], w + 1, nw - 1);
    i2c_read(a, r, nr, 1, w, nw);
    RET(OK);
}

static int burst_write(int a, int chunk, int delay, const uint8_t *d, int n)
{
    for (int i = 0; i < n; i += chunk) {
        if (i > 0) usleep(delay);
        i2c_write(a, d + i, n - i < chunk ? n - i : chunk);
    }
    return n;
}

static int burst_read(int a, int chunk, int iters, int delay, uint8_t *out)
{
    for (int i = 0; i < iters; i++) {
        if (i > 0) usleep(delay);
        i2c_read(a, out + i * chunk, chunk, 0, NULL, 0);
    }
    return chunk * iters;
}

API int Sys_BurstI2CWrite(int h, int a, int chunk, int delay, const uint8_t *d, int n, int *written)
{
    *written = 0;
    CHECK(h);
    if (a < 0 || a > 127 || chunk < 1 || delay < 0 || delay > 0xFFFF || n < 0 || n > 255) RET(E_PARAM);
    *written = burst_write(a, chunk, delay, d, n);
    RET(OK);
}

API int Sys_BurstI2CRead(int h, int a, int chunk, int iters, int delay, uint8_t *out, int *nread)
{
    *nread = 0;
    CHECK(h);
    if (a < 0 || a > 127 || chunk < 1 || iters < 1 || (long long)chunk * iters > 255 || delay < 0 || delay > 0xFFFF) RET(E_PARAM);
    *nread = burst_read(a, chunk, iters, delay, out);
    RET(OK);
}

API int Sys_BurstI2CWriteRead(int h, int a, int txchunk, int rxchunk, int iters, int delay,
                              const uint8_t *w, uint8_t *r, int nw, int *written, int *nread)
{
    *written = 0; *nread = 0;
    CHECK(h);
    if (a < 0 || a > 127 || txchunk < 1 || rxchunk < 1 || iters < 1 || (long long)rxchunk * iters > 255 ||
        delay < 0 || delay > 0xFFFF || nw < 0 || nw > 255) RET(E_PARAM);
    *written = burst_write(a, txchunk, delay, w, nw);
    usleep(delay);
    *nread = burst_read(a, rxchunk, iters, delay, r);
    RET(OK);
}

/* ---- SMBus ---- */
API int SMBus_WriteByte(int h, int a, int c, int v) { RET(smbus_write(h, a, c, (uint8_t)v, 1)); }
API int SMBus_WriteWord(int h, int a, int c, int v) { RET(smbus_write(h, a, c, (uint16_t)v, 2)); }
API int SMBus_Write32(int h, int a, int c, int v) { RET(smbus_write(h, a, c, (uint32_t)v, 4)); }
API int SMBus_Write64(int h, int a, int c, int64_t v) { RET(smbus_write(h, a, c, (uint64_t)v, 8)); }
API int SMBus_ReadByte(int h, int a, int c, int *v) { uint64_t x = 0; int st = smbus_read(h, a, c, &x, 1); *v = (int)x; RET(st); }
API int SMBus_ReadWord(int h, int a, int c, int *v) { uint64_t x = 0; int st = smbus_read(h, a, c, &x, 2); *v = (int)x; RET(st); }
API int SMBus_Read32(int h, int a, int c, int *v) { uint64_t x = 0; int st = smbus_read(h, a, c, &x, 4); *v = (int)(uint32_t)x; RET(st); }
API int SMBus_Read64(int h, int a, int c, uint64_t *v) { uint64_t x = 0; int st = smbus_read(h, a, c, &x, 8); *v = x; RET(st); }

API int SMBus_WriteBlock(int h, int a, int c, const uint8_t *d, int n)
{
    CHECK(h);
    if (a < 0 || a > 127 || c < 0 || c > 255 || n < 0 || n > 255) RET(E_PARAM);
    int st = bus_begin(); if (st) RET(st);
    uint8_t b[257]; b[0] = c; b[1] = n; memcpy(b + 2, d, n);
    reg_write(a, c, d, n);
    int k = (c == 0x05 && n >= 2) ? pplus_find(a, d[0], d[1], 1) : -1;
    if (k >= 0) { pplus[k].len = n - 2; memcpy(pplus[k].d, d + 2, n - 2); }
    ptrs[a] = c;
    mon_xfer(a, b, n + 2, 0, NULL, 0, 1);
    RET(OK);
}

API int SMBus_ReadBlock(int h, int a, int c, uint8_t *out, int *n)
{
    *n = 0;
    CHECK(h);
    if (a < 0 || a > 127 || c < 0 || c > 255) RET(E_PARAM);
    int st = bus_begin(); if (st) RET(st);
    uint8_t cmd = c, b[256];
    int len = regs[a][c].len;
    b[0] = len; reg_read(a, c, b + 1, len);
    memcpy(out, b + 1, len);
    *n = len;
    ptrs[a] = c;
    mon_xfer(a, &cmd, 1, 1, b, len + 1, 1);
    RET(OK);
}

API int SMBus_ProcessCall(int h, int a, int c, int w, int *r)
{
    *r = 0;
    CHECK(h);
    if (a < 0 || a > 127 || c < 0 || c > 255) RET(E_PARAM);
    int st = bus_begin(); if (st) RET(st);
    uint8_t b[3] = { c, w & 0xFF, w >> 8 & 0xFF }, rb[2];
    reg_write(a, c, b + 1, 2);
    reg_read(a, c, rb, 2);
    *r = rb[0] | rb[1] << 8;
    ptrs[a] = c;
    mon_xfer(a, b, 3, 1, rb, 2, 1);
    RET(OK);
}

API int SMBus_ProcessCallBlock(int h, int a, int c, const uint8_t *w, uint8_t *r, int nw, int *nr)
{
    *nr = 0;
    CHECK(h);
    if (a < 0 || a > 127 || c < 0 || c > 255 || nw < 0 || nw > 255) RET(E_PARAM);
    int st = bus_begin(); if (st) RET(st);
    uint8_t b[257], rb[256]; b[0] = c; b[1] = nw; memcpy(b + 2, w, nw);
    int k = (c == 0x06 && nw >= 2) ? pplus_find(a, w[0], w[1], 0) : -1;
    int n = nw;
    if (k >= 0) { n = pplus[k].len; memcpy(rb + 1, pplus[k].d, n); }
    else { reg_write(a, c, w, nw); reg_read(a, c, rb + 1, nw); }
    rb[0] = n;
    memcpy(r, rb + 1, n);
    *nr = n;
    ptrs[a] = c;
    mon_xfer(a, b, nw + 2, 1, rb, n + 1, 1);
    RET(OK);
}

API int SMBus_SendByte(int h, int a, int c)
{
    CHECK(h);
    if (a < 0 || a > 127 || c < 0 || c > 255) RET(E_PARAM);
    int st = bus_begin(); if (st) RET(st);
    uint8_t b = c;
    ptrs[a] = c; present[a] = 1;
    mon_xfer(a, &b, 1, 0, NULL, 0, 1);
    RET(OK);
}

API int SMBus_ReceiveByte(int h, int a, int *v)
{
    *v = 0;
    CHECK(h);
    if (a < 0 || a > 127) RET(E_PARAM);
    int st = bus_begin(); if (st) RET(st);
    uint8_t b;
    reg_read(a, ptrs[a], &b, 1);
    *v = b;
    mon_xfer(a, NULL, 0, 1, &b, 1, 1);
    RET(OK);
}

API int SMBus_QuickCommand(int h, int a, int read)
{
    CHECK(h);
    if (a < 0 || a > 127) RET(E_PARAM);
    int st = bus_begin(); if (st) RET(st);
    present[a] = 1;
    mon_xfer(a, NULL, 0, read != 0, NULL, 0, 1);
    RET(OK);
}

API int SMBus_PecEnable(int h) { CHECK(h); cur.pec = 1; RET(OK); }
API int SMBus_PecDisable(int h) { CHECK(h); cur.pec = 0; RET(OK); }
API int SMBus_GetPecStatus(int h, int *on) { CHECK(h); *on = cur.pec; RET(OK); }

API int SMBus_SetBusSpeed(int h, int speed)
{
    CHECK(h);
    if (speed < 0 || speed > 2) RET(E_PARAM);
    cur.speed = speed;
    RET(OK);
}

API int SMBus_GetBusSpeed(int h, int *speed) { CHECK(h); *speed = cur.speed; RET(OK); }

API int SMBus_SetClockTimeout(int h, int ms)
{
    CHECK(h);
    if (ms < 0 || ms > 0xFFFF) RET(E_PARAM);
    cur.timeout_ms = ms;
    RET(OK);
}

API int SMBus_GetClockTimeout(int h, int *ms) { CHECK(h); *ms = cur.timeout_ms; RET(OK); }

/* Bit 0 SCL, bit 1 SDA; SCL reads low while a simulated clock-low stretch lasts. */
API int SMBus_ReadI2CBusstate(int h, int *state)
{
    CHECK(h);
    *state = (now_us() < scl_low_until ? 0 : 1) | 2;
    RET(OK);
}

API int SMBus_SimulateClocklowstretching(int h, int us)
{
    CHECK(h);
    if (us < 0) RET(E_PARAM);
    scl_low_until = now_us() + us;
    RET(OK);
}

/* ---- PMBus ---- */
static int ext_find(int a, int c, int e, int create)
{
    int free_slot = -1;
    for (int i = 0; i < 1024; i++) {
        if (ext[i].used && ext[i].a == a && ext[i].c == c && ext[i].e == e) return i;
        if (!ext[i].used && free_slot < 0) free_slot = i;
    }
    if (create && free_slot >= 0) { ext[free_slot].used = 1; ext[free_slot].a = a; ext[free_slot].c = c; ext[free_slot].e = e; }
    return create ? free_slot : -1;
}

static int ext_access(int h, int a, int c, int e, int *v, int n, int write)
{
    CHK(h);
    if (a < 0 || a > 127 || c < 0 || c > 255 || e < 0 || e > 255) return E_PARAM;
    int st = bus_begin(); if (st) return st;
    int i = ext_find(a, c, e, write);
    if (write && i < 0) return E_OVERFLOW;
    uint8_t b[4] = { c, e, 0, 0 };
    if (write) {
        ext[i].d[0] = *v; ext[i].d[1] = n > 1 ? *v >> 8 : 0;
        memcpy(b + 2, ext[i].d, n);
        present[a] = 1;
        mon_xfer(a, b, 2 + n, 0, NULL, 0, 1);
    } else {
        if (i >= 0) memcpy(b + 2, ext[i].d, n);
        *v = n > 1 ? b[2] | b[3] << 8 : b[2];
        mon_xfer(a, b, 2, 1, b + 2, n, 1);
    }
    return OK;
}

API int PMBus_ExtendedReadByte(int h, int a, int c, int e, int *v) { *v = 0; RET(ext_access(h, a, c, e, v, 1, 0)); }
API int PMBus_ExtendedReadWord(int h, int a, int c, int e, int *v) { *v = 0; RET(ext_access(h, a, c, e, v, 2, 0)); }
API int PMBus_ExtendedWriteByte(int h, int a, int c, int e, int v) { RET(ext_access(h, a, c, e, &v, 1, 1)); }
API int PMBus_ExtendedWriteWord(int h, int a, int c, int e, int v) { RET(ext_access(h, a, c, e, &v, 2, 1)); }

API int PMBus_SetControlLine(int h, int mask, int value)
{
    CHECK(h);
    if (mask < 0 || mask > 0xFF) RET(E_PARAM);
    cur.ctrl_lines = (cur.ctrl_lines & ~mask) | (value & mask);
    RET(OK);
}

API int PMBus_GetControlLine(int h, int mask, int *value)
{
    CHECK(h);
    if (mask < 0 || mask > 0xFF) RET(E_PARAM);
    *value = cur.ctrl_lines & mask;
    RET(OK);
}

/* Buffer: [count] then per record [type 0A/0C/0E/10/12][address][command]([length] for 12)[data LSB first]. */
API int PMBus_GroupCommand(int h, const uint8_t *buf, int len, int *last_a, int *last_c)
{
    *last_a = 0; *last_c = 0;
    CHECK(h);
    if (len < 1 || len > 2048) RET(E_PARAM);
    int st = bus_begin(); if (st) RET(st);
    int k = 1;
    char line[4096]; int n = 0;
    for (int i = 0; i < buf[0]; i++) {
        if (k + 3 > len) { st = E_GROUP; break; }
        int type = buf[k], a = buf[k + 1], c = buf[k + 2], w;
        k += 3;
        switch (type) {
        case 0x0A: w = 1; break;
        case 0x0C: w = 2; break;
        case 0x0E: w = 4; break;
        case 0x10: w = 8; break;
        case 0x12: w = k < len ? buf[k++] : -1; break;
        default: w = -1;
        }
        if (w < 0 || a > 127 || k + w > len) { st = E_GROUP; break; }
        reg_write(a, c, buf + k, w);
        ptrs[a] = c;
        if (n < 3900) n += snprintf(line + n, sizeof line - n, "%s%02X W %02X", i ? " Sr " : "S ", a, c);
        for (int j = 0; j < w && n < 3900; j++) n += snprintf(line + n, sizeof line - n, " %02X", buf[k + j]);
        k += w;
        *last_a = a; *last_c = c;
    }
    if (n) mon_put("%s P\n", line);
    RET(st);
}

static int alerting(int a)
{
    return regs[a][0x78].len > 0 && regs[a][0x78].d[0] != 0 && !ara_done[a];
}

/* Alert Response Address read: the lowest alerting device answers and releases SMBALERT. */
static int ara(int *a)
{
    for (int i = 0; i < 128; i++)
        if (alerting(i)) {
            uint8_t b = i << 1;
            ara_done[i] = 1;
            mon_xfer(0x0C, NULL, 0, 1, &b, 1, 1);
            *a = i;
            return OK;
        }
    mon_put("S 0C R NACK P\n");
    return E_NACK;
}

static int alert_pin(void)
{
    for (int i = 0; i < 128; i++) if (alerting(i)) return 0;
    return 1;
}

API int PMBus_GetARA(int h, int *a) { *a = 0; CHECK(h); int st = bus_begin(); if (st) RET(st); RET(ara(a)); }

API int PMBus_GetAllARA(int h, uint8_t *addrs, int *n, int *pin)
{
    *n = 0; *pin = 0;
    CHECK(h);
    int st = bus_begin(); if (st) RET(st);
    int a;
    while (*n < 128 && !alert_pin() && ara(&a) == OK) addrs[(*n)++] = a;
    *pin = alert_pin();
    RET(OK);
}

API int PMBus_GetAlertPinStatus(int h, int *pin) { CHECK(h); *pin = alert_pin(); RET(OK); }
API int PMBus_EnableAlertInterruptHandling(int h) { CHECK(h); cur.alert_irq = 1; RET(OK); }
API int PMBus_DisableAlertInterruptHandling(int h) { CHECK(h); cur.alert_irq = 0; RET(OK); }
API int PMBus_IsAlertInterruptHandlingEnabled(int h, int *on) { CHECK(h); *on = cur.alert_irq; RET(OK); }

/*
 * Zone read: every device on the bus answers with its value of command `id`, or, when bit 7 of the
 * control word is set, with its STATUS_BYTE/STATUS_WORD (0x78/0x79) masked by `id` if nonzero.
 * Record: data (width bytes), address<<1 | page flag, page (the device's PAGE, command 0x00, if set).
 */
static int zone_read(int h, int a, uint8_t *out, int *n, int ctrl, int id, int width)
{
    *n = 0;
    CHK(h);
    if (a < 0 || a > 127 || ctrl < 0 || ctrl > 0xFF || id < 0 || id > 0xFFFF) return E_PARAM;
    int st = bus_begin(); if (st) return st;
    uint8_t cmd[2] = { ctrl, id };
    mon_xfer(a, cmd, 2, 0, NULL, 0, 1);
    for (int s = 0; s < 128; s++) {
        if (!present[s]) continue;
        uint8_t d[2];
        if (ctrl & 0x80) {
            reg_read(s, width == 1 ? 0x78 : 0x79, d, width);
            d[0] &= id; if (width > 1) d[1] &= id >> 8;
            if (!d[0] && (width == 1 || !d[1])) continue;
        } else {
            if (!regs[s][id & 0xFF].set) continue;
            reg_read(s, id, d, width);
        }
        int page = regs[s][0].set, k = width + 1 + page;
        if (*n + k > 255) break;
        memcpy(out + *n, d, width);
        out[*n + width] = s << 1 | page;
        if (page) out[*n + width + 1] = regs[s][0].d[0];
        mon_xfer(s, NULL, 0, 1, out + *n, k, 1);
        *n += k;
    }
    return OK;
}

API int PMBus_ZoneReadByte(int h, int a, uint8_t *out, int *n, int ctrl, int id) { RET(zone_read(h, a, out, n, ctrl, id, 1)); }
API int PMBus_ZoneReadWord(int h, int a, uint8_t *out, int *n, int ctrl, int id) { RET(zone_read(h, a, out, n, ctrl, id, 2)); }

/* ---- I2C bus monitor ---- */
API int I2CBusMon_StartI2CBusMonitor(int h, int min_bytes, int timeout_us)
{
    CHECK(h);
    if (min_bytes < 1 || min_bytes > MON_SIZE || timeout_us < 0) RET(E_PARAM);
    pthread_mutex_lock(&mon_lock);
    int st = mon_on ? E_MONSTATE : OK;
    if (!st) { mon_on = 1; mon_count = 0; mon_min = min_bytes; mon_timeout_us = timeout_us; }
    pthread_mutex_unlock(&mon_lock);
    RET(st);
}

/* Data is offered to the PC once min_bytes are captured or the oldest byte is timeout_us old. */
API int I2CBusMon_GetFIFOInfo(int h, int *avail, int *received, int *size)
{
    *avail = 0; *received = 0; *size = MON_SIZE;
    if (!handle_open || h != handle_open) return E_HANDLE;
    pthread_mutex_lock(&mon_lock);
    *received = mon_count;
    if (mon_count > 0 && (mon_stopping || mon_count >= mon_min || now_us() - mon_first >= mon_timeout_us)) *avail = mon_count;
    mon_polls++;
    pthread_mutex_unlock(&mon_lock);
    return OK;
}

API int I2CBusMon_ReadI2CMonitordata(int h, int n, int *nread, uint8_t *out)
{
    *nread = 0;
    if (!handle_open || h != handle_open) return E_HANDLE;
    if (n < 0) return E_PARAM;
    pthread_mutex_lock(&mon_lock);
    int k = n < mon_count ? n : mon_count;
    memcpy(out, mon_fifo, k);
    memmove(mon_fifo, mon_fifo + k, mon_count - k);
    mon_count -= k;
    mon_first = now_us();
    mon_polls = 0;
    *nread = k;
    pthread_mutex_unlock(&mon_lock);
    return OK;
}

/* Stops capturing, then hands over what is still captured: waits (up to 2 s) until the PC has read
 * the FIFO empty and polled once more, i.e. its reader has stored the last data. */
API int I2CBusMon_StopI2CBusMonitor(int h)
{
    CHECK(h);
    pthread_mutex_lock(&mon_lock);
    int st = mon_on ? OK : E_MONSTATE;
    mon_on = 0; mon_stopping = 1; mon_polls = 0;
    pthread_mutex_unlock(&mon_lock);
    for (int i = 0; !st && i < 2000; i++) {
        pthread_mutex_lock(&mon_lock);
        int done = mon_count == 0 && mon_polls > 0;
        pthread_mutex_unlock(&mon_lock);
        if (done) break;
        usleep(1000);
    }
    pthread_mutex_lock(&mon_lock); mon_stopping = 0; mon_count = 0; pthread_mutex_unlock(&mon_lock);
    RET(st);
}

/* ---- script engine and its memories (1 script, 2 transfer, 3 receive FIFO) ---- */
static void run_script(void)
{
    sstate = S_RUNNING;
    while (sframe * 3 + 2 < mlen[0]) {
        uint8_t *f = mem[0] + sframe * 3;
        int op = f[0], a = f[1], n = f[2];
        if (op == 0) break;
        if (a > 127 || op > 3) { sstate = S_HALT_FRAME; return; }
        if (op == 1) {
            if (xfer_pos + n > mlen[1]) { sstate = S_HALT_FRAME; return; }
            i2c_write(a, mem[1] + xfer_pos, n);
            xfer_pos += n;
        } else if (op == 2) {
            if (mlen[2] + n > msize[2]) { sstate = S_HALT_FIFO; return; }
            i2c_read(a, mem[2] + mlen[2], n, 0, NULL, 0);
            mlen[2] += n;
        } else {
            sframe++;
            sstate = S_PAUSED;
            return;
        }
        sframe++;
    }
    sstate = S_COMPLETED;
}

static int halted(void) { return sstate == S_PAUSED || sstate == S_STOPPED || sstate == S_HALT_FIFO || sstate == S_HALT_FRAME; }

API int Script_WriteScriptBuffer(int h, const uint16_t *name, int type, int off, const uint8_t *d, int n)
{
    CHECK(h);
    if (type < 1 || type > 3 || off < 0 || n < 0) RET(E_PARAM);
    if ((long long)off + n > msize[type - 1]) RET(E_OVERFLOW);
    char s[33];
    if (type == 1 && utf16_to_utf8(name, s, 32)) RET(E_PARAM);
    memcpy(mem[type - 1] + off, d, n);
    if (off + n > mlen[type - 1]) mlen[type - 1] = off + n;
    if (type == 1) { strcpy(script_name, s); sstate = S_IDLE; sframe = 0; }
    RET(OK);
}

API int Script_GetScriptName(int h, char *name) { name[0] = 0; CHECK(h); snprintf(name, 33, "%s", script_name); RET(OK); }
API int Script_GetScriptExecStatus(int h, int *state, int *frame) { CHECK(h); *state = sstate; *frame = sframe; RET(OK); }

API int Script_StartScriptExec(int h)
{
    CHECK(h);
    if (mlen[0] < 3) RET(E_STATE);
    sframe = 0; xfer_pos = 0;
    run_script();
    RET(OK);
}

API int Script_StopScriptExec(int h)
{
    CHECK(h);
    if (!halted() && sstate != S_RUNNING) RET(E_STATE);
    sstate = S_STOPPED;
    RET(OK);
}

API int Script_ResumeScriptExec(int h) { CHECK(h); if (!halted()) RET(E_STATE); run_script(); RET(OK); }

API int Script_ResumeScriptExecFromNextFrame(int h)
{
    CHECK(h);
    if (!halted()) RET(E_STATE);
    sframe++;
    run_script();
    RET(OK);
}

API int Script_ReadScriptBuffer(int h, int type, int off, uint8_t *out, int n, int timeout_ms, int *nread)
{
    *nread = 0;
    CHECK(h);
    if (type < 1 || type > 3 || off < 0 || n < 0 || timeout_ms < 0) RET(E_PARAM);
    if ((long long)off + n > msize[type - 1]) RET(E_OVERFLOW);
    memcpy(out, mem[type - 1] + off, n);
    *nread = n;
    RET(OK);
}

/* Moves up to n bytes from the board's receive FIFO into the DLL's read buffer. */
API int Script_InitiateReadReceiveFIFO(int h, int n)
{
    CHECK(h);
    if (n < 0) RET(E_PARAM);
    int k = n;
    if (k > mlen[2]) k = mlen[2];
    if (k > rdmax - rdcount) k = rdmax - rdcount;
    memcpy(rdbuf + rdcount, mem[2], k);
    memmove(mem[2], mem[2] + k, mlen[2] - k);
    mlen[2] -= k;
    rdcount += k;
    RET(OK);
}

API int Script_GetNumberOfBytesInReceiveFIFOReadBuffer(int h, int *n) { CHECK(h); *n = rdcount - rdindex; RET(OK); }

API int Script_GetDataReadFromReceiveFIFO(int h, uint8_t *out, int n, int *nread)
{
    *nread = 0;
    CHECK(h);
    if (n < 0) RET(E_PARAM);
    int k = n < rdcount - rdindex ? n : rdcount - rdindex;
    memcpy(out, rdbuf + rdindex, k);
    rdindex += k;
    *nread = k;
    RET(OK);
}

API int Script_ClearReceiveFIFOReadBuffer(int h) { CHECK(h); rdcount = rdindex = 0; RET(OK); }

API int Script_SetMaxSizeReceiveFIFOReadBuffer(int h, int n)
{
    CHECK(h);
    if (n < 1 || n > BOARD_RAM) RET(E_PARAM);
    rdmax = n; rdcount = rdindex = 0;
    RET(OK);
}

static void reset_mem(int i)
{
    memset(mem[i], 0, sizeof mem[i]);
    mlen[i] = 0;
    if (i == 0) { sstate = S_IDLE; sframe = 0; script_name[0] = 0; }
    if (i == 1) xfer_pos = 0;
}

API int Script_ResetScriptBuffer(int h, int type)
{
    CHECK(h);
    if (type < 1 || type > 4) RET(E_PARAM);
    for (int i = 0; i < 3; i++) if (type == 4 || type == i + 1) reset_mem(i);
    RET(OK);
}

API int Script_SetScriptBufferSize(int h, int s, int t, int r)
{
    CHECK(h);
    if (s < 0 || t < 0 || r < 0) RET(E_PARAM);
    if ((long long)s + t + r > BOARD_RAM) RET(E_OVERFLOW);
    msize[0] = s; msize[1] = t; msize[2] = r;
    for (int i = 0; i < 3; i++) reset_mem(i);
    RET(OK);
}

API int Script_GetScriptBufferSize(int h, int *s, int *t, int *r) { CHECK(h); *s = msize[0]; *t = msize[1]; *r = msize[2]; RET(OK); }
