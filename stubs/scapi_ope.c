/*
 * Stand-in for scapi_ope.dll, the smart-card reader API (a device, not to be had here).
 * It serves one inserted card from a card file: stubs/data/card.txt, or the file that the
 * environment variable SCAPI_CARD_FILE names. Without a card file every call answers as a reader
 * without a card: SCAPI_FAILED with NO CARD PRESENT. The PIN entered on the reader's PIN pad is
 * taken from the environment variable SCAPI_PIN_ENTRY.
 *
 * Card file lines: name=value for reader, serial, atr, card_type, pin and key (the card's own
 * secret for its answer over a random), and AID@offset=text for the applet data that ReadData
 * returns (text written at that byte offset of the applet, spaces elsewhere).
 * String buffers are the caller's pre-sized strings: their length is the room there is.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define SCAPI_FAILED (-1)
#define ST_INCORRECT_PIN 0x3E9
#define ST_PIN_BLOCKED 0x3EA
#define ST_SECURITY_NOT_SATISFIED 0x3FF
#define ST_APPLICATION_NOT_EXIST 0x44D
#define ST_UNKNOWN_READER 0x7D1
#define ST_NO_CARD_PRESENT 0x7D2
#define ST_READER_NOT_OPEN 0x7D3
#define ST_SYSTEM_CANCELLED 0xBB9
#define PIN_TRIES 3
#define APPLET_SIZE 8192
#define MAX_APPLETS 8

static struct {
    char reader[128], serial[64], atr[128], pin[32], key[128];
    int card_type;
    int applets;
    char aid[MAX_APPLETS][40];
    char data[MAX_APPLETS][APPLET_SIZE];
} card;
static int card_loaded, reader_open, applet = -1, pin_verified, pin_failures;

static void chomp(char *s) { s[strcspn(s, "\r\n")] = 0; }

/* Reads the card file; 0 when there is none (no card in the reader). */
static int load_card(void)
{
    const char *path = getenv("SCAPI_CARD_FILE");
    FILE *f = fopen(path && *path ? path : CARD_FILE, "r");
    char line[8192];
    memset(&card, 0, sizeof card);
    card_loaded = 0;
    if (!f) return 0;
    while (fgets(line, sizeof line, f)) {
        char *eq = strchr(line, '='), *at = strchr(line, '@');
        chomp(line);
        if (line[0] == '#' || !eq) continue;
        *eq = 0;
        if (at && at < eq) {
            int i, off = atoi(at + 1);
            size_t len = strlen(eq + 1);
            *at = 0;
            for (i = 0; i < card.applets && strcmp(card.aid[i], line); i++) ;
            if (i == card.applets && card.applets < MAX_APPLETS) {
                snprintf(card.aid[card.applets], sizeof card.aid[0], "%.39s", line);
                memset(card.data[card.applets++], ' ', APPLET_SIZE);
            }
            if (i < card.applets && off >= 0 && off + len <= APPLET_SIZE) memcpy(card.data[i] + off, eq + 1, len);
        } else if (!strcmp(line, "reader")) strncpy(card.reader, eq + 1, sizeof card.reader - 1);
        else if (!strcmp(line, "serial")) strncpy(card.serial, eq + 1, sizeof card.serial - 1);
        else if (!strcmp(line, "atr")) strncpy(card.atr, eq + 1, sizeof card.atr - 1);
        else if (!strcmp(line, "pin")) strncpy(card.pin, eq + 1, sizeof card.pin - 1);
        else if (!strcmp(line, "key")) strncpy(card.key, eq + 1, sizeof card.key - 1);
        else if (!strcmp(line, "card_type")) card.card_type = atoi(eq + 1);
    }
    fclose(f);
    return card_loaded = 1;
}

static short fail(int *status, int code) { *status = code; return SCAPI_FAILED; }

/* Copies text into a caller's buffer of spaces, no further than the buffer reaches. */
static void fill(char *buf, const char *text, size_t len)
{
    size_t room = strlen(buf);
    memcpy(buf, text, len < room ? len : room);
}

static int trimmed_equal(const char *a, const char *b)
{
    size_t n = strlen(b);
    while (*a == ' ') a++;
    if (strncmp(a, b, n)) return 0;
    for (a += n; *a == ' '; a++) ;
    return *a == 0;
}

short SetDebugOption(int debug_level) { (void)debug_level; return 0; }

short ListReader(char *list, int *status)
{
    char entry[160];
    int n;
    if (!load_card()) return fail(status, ST_NO_CARD_PRESENT);
    n = snprintf(entry, sizeof entry, "%02d%s", (int)strlen(card.reader), card.reader);
    fill(list, entry, (size_t)n);
    *status = 0;
    return 0;
}

short OpenReader(char *reader_name, int *status)
{
    pin_verified = 0;
    applet = -1;
    reader_open = 0;
    if (!load_card()) return fail(status, ST_NO_CARD_PRESENT);
    if (!trimmed_equal(reader_name, card.reader)) return fail(status, ST_UNKNOWN_READER);
    reader_open = 1;
    *status = 0;
    return 0;
}

short CloseReader(void)
{
    reader_open = pin_verified = 0;
    applet = -1;
    return 0;
}

short GetCardStatus(char *atr, int *atr_len, int time_out, int *card_type, int *status)
{
    (void)time_out;
    if (!reader_open) return fail(status, ST_READER_NOT_OPEN);
    if (!card_loaded) return fail(status, ST_NO_CARD_PRESENT);
    fill(atr, card.atr, strlen(card.atr));
    *atr_len = (int)strlen(card.atr) / 2;
    *card_type = card.card_type;
    *status = 0;
    return 0;
}

short GetCardInfo(char *card_sn, char *chip, char *os, char *pre_perso, char *perso, int *status)
{
    (void)chip; (void)os; (void)pre_perso; (void)perso;
    if (!reader_open) return fail(status, ST_READER_NOT_OPEN);
    fill(card_sn, card.serial, strlen(card.serial));
    *status = 0;
    return 0;
}

short SelectApplet(const unsigned char *aid, int aid_size, int *status)
{
    char hex[40] = "";
    int i;
    if (!reader_open) return fail(status, ST_READER_NOT_OPEN);
    for (i = 0; i < aid_size && i < 16; i++) sprintf(hex + 2 * i, "%02X", aid[i]);
    for (applet = 0; applet < card.applets && strcmp(card.aid[applet], hex); applet++) ;
    if (applet == card.applets) {
        applet = -1;
        return fail(status, ST_APPLICATION_NOT_EXIST);
    }
    *status = 0;
    return 0;
}

short ReadData(int block_id, int offset, int data_size, char *data_buf, int *status)
{
    (void)block_id;
    if (!reader_open) return fail(status, ST_READER_NOT_OPEN);
    if (applet < 0 || offset < 0 || data_size < 0 || offset + data_size > APPLET_SIZE) return fail(status, ST_SECURITY_NOT_SATISFIED);
    fill(data_buf, card.data[applet] + offset, (size_t)data_size);
    *status = 0;
    return 0;
}

short VerifyPIN(int pin_id, int share_data, int *try_remain, int *status)
{
    const char *entered = getenv("SCAPI_PIN_ENTRY");
    (void)pin_id; (void)share_data;
    if (!reader_open) return fail(status, ST_READER_NOT_OPEN);
    if (pin_failures >= PIN_TRIES) return fail(status, ST_PIN_BLOCKED);
    if (!entered) return fail(status, ST_SYSTEM_CANCELLED);
    if (strcmp(entered, card.pin)) {
        *try_remain = PIN_TRIES - ++pin_failures;
        return fail(status, ST_INCORRECT_PIN);
    }
    pin_failures = 0;
    pin_verified = 1;
    *try_remain = PIN_TRIES;
    *status = 0;
    return 0;
}

/* The card's answer over in_buf: 32 printable characters from its key and the random. */
short GetMatchStatus(int req_type, int req_mode, const char *in_buf, int in_size, char *out_buf, int *out_size, int *match_stt, int *status)
{
    char answer[32];
    int i, j;
    (void)req_type; (void)req_mode;
    if (!reader_open) return fail(status, ST_READER_NOT_OPEN);
    if (!pin_verified) return fail(status, ST_SECURITY_NOT_SATISFIED);
    for (i = 0; i < (int)sizeof answer; i++) {
        unsigned long h = 2166136261UL ^ (unsigned long)i;
        for (j = 0; card.key[j]; j++) h = ((h ^ (unsigned char)card.key[j]) * 16777619UL) & 0xFFFFFFFFUL;
        for (j = 0; j < in_size; j++) h = ((h ^ (unsigned char)in_buf[j]) * 16777619UL) & 0xFFFFFFFFUL;
        answer[i] = (char)(0x21 + h % 94);
    }
    *out_size = (int)strlen(out_buf) < (int)sizeof answer ? (int)strlen(out_buf) : (int)sizeof answer;
    memcpy(out_buf, answer, (size_t)*out_size);
    *match_stt = 1;
    *status = 0;
    return 0;
}
