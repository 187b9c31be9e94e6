/* Stand-in for the programmer device (hardware), behind the winusb.dll replacement. It answers
   what the updater sends:
     EE            27 bytes: version text in 0..16, revision (8 hex digits) in 18..25
     58 len        06; then per chunk a 60 header with its count and the data, each answered 06;
                   then E0 with the low byte of the negated 16-bit byte sum: 06 if it matches, else FF
     57 len        06, then the stored firmware in 64-byte blocks padded with FF; the next block on
                   06, none after D0
     55            06 (into the bootloader)
     00/0F/F0      updater start, data and end records (checksum over the first RecLen bytes, at
                   RecLen+1): a 5-byte reply, ResType at 2 (00 Ack, F0 Nak), FieldType at 3
   Environment: ISP_STUB_VERSION and ISP_STUB_REVISION set the version and revision it reports,
   ISP_STUB_ABSENT unplugs it, and ISP_STUB_OUT names a folder where it writes what it was sent:
   firmware.bin, software.bin and software.adr (the start address in hex). */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>
#include "device.h"

#define MAX_IMAGE (16u * 1024 * 1024)
#define ACK 0x06
#define NAK_PARAMETER 0xE4   /* FieldType.PARAMETER_ERR */
#define NAK_UNUSED_AREA 0xE8 /* FieldType.UNUSED_AREA_ERR */

const unsigned char device_guid[16] = {0xA5, 0x7A, 0x99, 0xD3, 0xB2, 0x2F, 0x2E, 0x40,
                                       0x8F, 0x8A, 0x8D, 0x5A, 0xD4, 0xE7, 0x8A, 0x80};
const char device_path[] = "\\\\?\\usb#vid_0000&pid_0000#stand-in#{d3997aa5-2fb2-402e-8f8a-8d5ad4e78a80}";

static unsigned char pending[4096];
static size_t pending_len;

static enum { IDLE, FW_HEADER, FW_DATA, VERIFY } state = IDLE;
static unsigned char *firmware;
static size_t fw_expected, fw_received, fw_chunk, verify_len, verify_pos;
static uint16_t fw_sum;

static unsigned char *software;
static uint32_t sw_start, sw_end;

int device_present(void) { return getenv("ISP_STUB_ABSENT") == NULL; }

static uint32_t be32(const unsigned char *p) {
    return (uint32_t)p[0] << 24 | (uint32_t)p[1] << 16 | (uint32_t)p[2] << 8 | p[3];
}

static void queue(const unsigned char *buf, size_t len) {
    if (pending_len + len > sizeof pending) return;
    memcpy(pending + pending_len, buf, len);
    pending_len += len;
}

static void answer(unsigned char code) {
    unsigned char r[4] = {code, 0, 0, 0};
    queue(r, 4);
}

static void save(const char *name, const void *data, size_t len) {
    const char *dir = getenv("ISP_STUB_OUT");
    char path[4096];
    FILE *f;
    if (dir == NULL) return;
    snprintf(path, sizeof path, "%s/%s", dir, name);
    if ((f = fopen(path, "wb")) == NULL) return;
    fwrite(data, 1, len, f);
    fclose(f);
}

static void version(void) {
    const char *ver = getenv("ISP_STUB_VERSION"), *rev = getenv("ISP_STUB_REVISION");
    unsigned char r[27] = {0};
    if (ver == NULL) ver = "Ver1.00";
    if (rev == NULL) rev = "0000B100";
    strncpy((char *)r, ver, 17);
    memset(r + 18, '0', 8);
    memcpy(r + 18, rev, strlen(rev) < 8 ? strlen(rev) : 8);
    queue(r, sizeof r);
}

static void verify_block(void) {
    unsigned char block[64];
    size_t i;
    for (i = 0; i < 64; i++) {
        size_t at = verify_pos + i;
        block[i] = at < fw_received ? firmware[at] : 0xFF;
    }
    queue(block, 64);
}

static unsigned char updater_sum(const unsigned char *buf, size_t len) {
    unsigned char sum = 0;
    while (len--) sum += *buf++;
    return (unsigned char)~sum;
}

static void updater_reply(unsigned char field) {
    unsigned char r[5] = {0xFF, 3, field ? 0xF0 : 0x00, field, 0};
    r[4] = updater_sum(r, 3);
    queue(r, 5);
}

static void updater_record(const unsigned char *buf, size_t len) {
    size_t reclen = len > 1 ? buf[1] : 0;
    if (len < reclen + 2 || buf[reclen + 1] != updater_sum(buf, reclen)) {
        updater_reply(NAK_PARAMETER);
        return;
    }
    if (buf[0] == 0x00 && reclen >= 12) {
        uint32_t start = be32(buf + 4), end = be32(buf + 8);
        if (end < start || end - start >= MAX_IMAGE) { updater_reply(NAK_PARAMETER); return; }
        free(software);
        software = malloc(end - start + 1);
        memset(software, 0xFF, end - start + 1);
        sw_start = start;
        sw_end = end;
        updater_reply(0);
    } else if (buf[0] == 0x0F && reclen >= 5) {
        uint32_t adr = be32(buf + 2), n = reclen - 5;
        if (software == NULL || adr < sw_start || adr > sw_end || n > sw_end - adr + 1) {
            updater_reply(NAK_UNUSED_AREA);
            return;
        }
        memcpy(software + (adr - sw_start), buf + 6, n);
        updater_reply(0);
    } else if (buf[0] == 0xF0 && software != NULL) {
        char adr[16];
        save("software.bin", software, sw_end - sw_start + 1);
        snprintf(adr, sizeof adr, "%08X\n", sw_start);
        save("software.adr", adr, strlen(adr));
        updater_reply(0);
    } else {
        updater_reply(NAK_PARAMETER);
    }
}

void device_write(const unsigned char *buf, size_t len) {
    if (len == 0) return;
    if (state == FW_DATA) {
        size_t i, n = len < fw_chunk ? len : fw_chunk;
        if (fw_received + n > fw_expected) n = fw_expected - fw_received;
        for (i = 0; i < n; i++) fw_sum += firmware[fw_received++] = buf[i];
        state = FW_HEADER;
        answer(ACK);
        return;
    }
    if (state == FW_HEADER && buf[0] == 0x60 && len >= 4) {
        fw_chunk = (size_t)buf[1] << 16 | (size_t)buf[2] << 8 | buf[3];
        state = FW_DATA;
        return;
    }
    if (state == FW_HEADER && buf[0] == 0xE0 && len >= 2) {
        int match = buf[1] == (unsigned char)(-fw_sum);
        if (match) save("firmware.bin", firmware, fw_received);
        state = IDLE;
        answer(match ? ACK : 0xFF);
        return;
    }
    if (state == VERIFY && (buf[0] == 0x06 || buf[0] == 0xD0)) {
        verify_pos += 64;
        if (buf[0] == 0x06 && verify_pos < verify_len) verify_block();
        else state = IDLE;
        return;
    }
    state = IDLE;
    switch (buf[0]) {
    case 0xEE:
        version();
        break;
    case 0x58:
        if (len < 5 || be32(buf + 1) > MAX_IMAGE) { answer(0xFF); break; }
        fw_expected = be32(buf + 1);
        free(firmware);
        firmware = malloc(fw_expected + 1);
        fw_received = 0;
        fw_sum = 0;
        state = FW_HEADER;
        answer(ACK);
        break;
    case 0x57:
        if (len < 5) { answer(0xFF); break; }
        verify_len = be32(buf + 1);
        verify_pos = 0;
        answer(ACK);
        if (verify_len > 0) { state = VERIFY; verify_block(); }
        break;
    case 0x55:
        answer(ACK);
        break;
    case 0x00: case 0x0F: case 0xF0:
        updater_record(buf, len);
        break;
    }
}

size_t device_read(unsigned char *buf, size_t len) {
    size_t n = len < pending_len ? len : pending_len;
    memcpy(buf, pending, n);
    memmove(pending, pending + n, pending_len - n);
    pending_len -= n;
    return n;
}

void device_flush(void) { pending_len = 0; }
