/*
 * Stand-in for AMI32.DLL, the AMI middleware to the civil registry (a server, not to be had here).
 * It answers AMI_REQUEST from the registry records of stubs/data/registry.txt, or of the file that
 * the environment variable AMI_REGISTRY_FILE names:
 *   9080  a fresh 32-character random for the officer's PID and card ID;
 *   9081  a session key, only for a random issued to that PID and card ID (each random once);
 *   0101, 0102, 0105, 0205, 0302  fixed-layout lookups (RND_Renamed.vb's layouts, Thai text in
 *         code page 874), served only for the session key issued to the requester's PID and card ID;
 *   5000, 6000  one-string lookups with a session key, answered as code, ReturnStatus5 and JSON.
 * Return codes: 00000 found, 00101 not found, 00201 key not issued, 00202 random not issued,
 * 00301 invalid request. Transport status: 1 unknown request, 2 no registry file, 3 reply too big.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <pthread.h>

#define MAX_RECORDS 512
#define MAX_FIELDS 64
#define MAX_ISSUED 256
#define TOKEN 32

typedef struct { char *kind, *key; int n; char *name[MAX_FIELDS], *value[MAX_FIELDS]; } record;
typedef struct { char pid[14], cid[17], token[TOKEN + 1]; } issue;
typedef struct { int width; const char *field; } column;

static record records[MAX_RECORDS];
static int record_count, loaded;
static issue randoms[MAX_ISSUED], keys[MAX_ISSUED];
static int random_count, key_count;
static char session[256];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static int load_registry(void)
{
    const char *path = getenv("AMI_REGISTRY_FILE");
    FILE *f;
    char line[8192];
    if (loaded) return 1;
    f = fopen(path && *path ? path : REGISTRY_FILE, "r");
    if (!f) return 0;
    while (record_count < MAX_RECORDS && fgets(line, sizeof line, f)) {
        record *r = &records[record_count];
        char *part, *save = NULL;
        line[strcspn(line, "\r\n")] = 0;
        if (line[0] == '#' || !strchr(line, '|')) continue;
        r->kind = strdup(strtok_r(line, "|", &save));
        r->key = strdup((part = strtok_r(NULL, "|", &save)) ? part : "");
        while ((part = strtok_r(NULL, "|", &save)) && r->n < MAX_FIELDS) {
            char *eq = strchr(part, '=');
            if (!eq) continue;
            *eq = 0;
            r->name[r->n] = strdup(part);
            r->value[r->n++] = strdup(eq + 1);
        }
        record_count++;
    }
    fclose(f);
    return loaded = 1;
}

static const char *field(const record *r, const char *name)
{
    int i;
    if (!r) return "";
    if (!strcmp(name, "key")) return r->key;
    for (i = 0; i < r->n; i++)
        if (!strcmp(r->name[i], name)) return r->value[i];
    return "";
}

static record *find(const char *kind, const char *key)
{
    int i;
    for (i = 0; i < record_count; i++)
        if (!strcmp(records[i].kind, kind) && !strcmp(records[i].key, key)) return &records[i];
    return NULL;
}

/* A fixed-width request field as a C string, trailing spaces dropped. */
static void take(char *out, const char *data, int offset, int width)
{
    memcpy(out, data + offset, (size_t)width);
    out[width] = 0;
    while (width > 0 && out[width - 1] == ' ') out[--width] = 0;
}

/* UTF-8 text into a fixed-width field in code page 874, space padded. */
static void put(char *out, int width, const char *utf8)
{
    const unsigned char *s = (const unsigned char *)utf8;
    int n = 0;
    memset(out, ' ', (size_t)width);
    while (*s && n < width) {
        if (*s < 0x80) out[n++] = (char)*s++;
        else if (s[0] == 0xE0 && s[1] && s[2]) {
            unsigned code = ((s[0] & 0x0Fu) << 12) | ((s[1] & 0x3Fu) << 6) | (s[2] & 0x3Fu);
            out[n++] = (char)(code >= 0x0E01 && code <= 0x0E5B ? code - 0x0E01 + 0xA1 : '?');
            s += 3;
        } else {
            out[n++] = '?';
            for (s++; (*s & 0xC0) == 0x80; s++) ;
        }
    }
}

/* Code page 874 bytes (a request key) back to UTF-8. */
static void to_utf8(char *out, const char *tis)
{
    const unsigned char *s = (const unsigned char *)tis;
    for (; *s; s++) {
        if (*s < 0x80) { *out++ = (char)*s; continue; }
        unsigned code = *s - 0xA1u + 0x0E01u;
        *out++ = (char)(0xE0 | (code >> 12));
        *out++ = (char)(0x80 | ((code >> 6) & 0x3F));
        *out++ = (char)(0x80 | (code & 0x3F));
    }
    *out = 0;
}

static void fresh_token(char *out)
{
    static const char chars[] = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789";
    unsigned char bytes[TOKEN];
    FILE *f = fopen("/dev/urandom", "rb");
    int i;
    if (!f || fread(bytes, 1, TOKEN, f) != TOKEN) exit(70);
    fclose(f);
    for (i = 0; i < TOKEN; i++) out[i] = chars[bytes[i] % 62];
    out[TOKEN] = 0;
}

static void remember(issue *list, int *count, const char *pid, const char *cid, const char *token)
{
    issue *it = &list[(*count)++ % MAX_ISSUED];
    snprintf(it->pid, sizeof it->pid, "%s", pid);
    snprintf(it->cid, sizeof it->cid, "%s", cid);
    snprintf(it->token, sizeof it->token, "%s", token);
}

/* The entry issued with this token (to this PID and card ID unless pid is NULL), or NULL. */
static issue *issued(issue *list, int count, const char *pid, const char *cid, const char *token)
{
    int i;
    for (i = 0; i < count && i < MAX_ISSUED; i++)
        if (list[i].token[0] && !strcmp(list[i].token, token) && (!pid || (!strcmp(list[i].pid, pid) && !strcmp(list[i].cid, cid))))
            return &list[i];
    return NULL;
}

static const column POP[] = {{13, "key"}, {30, "titleDesc"}, {24, "firstName"}, {24, "lastName"}, {4, "genderDesc"},
    {8, "dateOfBirth"}, {30, "nationalityDesc"}, {24, "ownerStatusDesc"}, {24, "statusOfPersonDesc"}, {8, "dateOfMoveIn"},
    {3, "age"}, {13, "fatherPersonalID"}, {13, "motherPersonalID"}, {24, "fatherName"}, {24, "motherName"},
    {30, "fatherNationalityDesc"}, {30, "motherNationalityDesc"}, {30, "changeNationalityDesc"}, {8, "changeNationalityDate"},
    {11, "houseID"}, {220, "house.address"}, {2048, "reserve"}, {0, NULL}};
static const column POP_CODE[] = {{13, "key"}, {3, "titleCode"}, {24, "firstName"}, {24, "lastName"}, {1, "genderCode"},
    {8, "dateOfBirth"}, {3, "nationalityCode"}, {3, "ownerStatusCode"}, {1, "statusOfPersonCode"}, {8, "dateOfMoveIn"},
    {3, "age"}, {13, "fatherPersonalID"}, {13, "motherPersonalID"}, {24, "fatherName"}, {24, "motherName"},
    {3, "fatherNationalityCode"}, {3, "motherNationalityCode"}, {1, "changeNationalityCode"}, {8, "changeNationalityDate"},
    {11, "houseID"}, {16, "house.houseNo"}, {4, "house.alleyWayCode"}, {4, "house.alleyCode"}, {4, "house.roadCode"},
    {8, "house.subdistrictCode"}, {2, "optPStatCode"}, {30, "optFName"}, {30, "optMName"}, {30, "optLName"},
    {30, "optFatherName"}, {30, "optMotherName"}, {0, NULL}};
static const column HOUSE[] = {{11, "key"}, {40, "rcodeDesc"}, {16, "houseNo"}, {2, "villageNo"}, {25, "alleyWayDesc"},
    {25, "alleyDesc"}, {25, "roadDesc"}, {40, "subdistrictDesc"}, {40, "districtDesc"}, {40, "provinceDesc"},
    {30, "houseTypeDesc"}, {8, "buildingApproveDate"}, {8, "expireDate"}, {48, "housingName"}, {48, "buildingName"},
    {7, "buildingLocation"}, {5, "zipCode"}, {40, "houseManner"}, {6, "houseSize"}, {8, "livingSize"},
    {10, "landHoldingDocument"}, {12, "landHoldingNumber"}, {10, "landHoldingSize"}, {130, "telephoneNumber"},
    {12, "documentNumberOfApproval"}, {50, "communityName"}, {0, NULL}};
static const column ENGLISH[] = {{30, "englishTitleDesc"}, {30, "englishFirstName"}, {30, "englishMiddleName"},
    {30, "englishLastName"}, {30, "titleDesc"}, {30, "firstName"}, {30, "middleName"}, {30, "lastName"}, {0, NULL}};

/* Fills the columns of a person or house record; "house." fields come from the person's house. */
static int put_columns(char *out, const column *cols, const record *r)
{
    const record *house = find("house", field(r, "houseID"));
    int n = 0;
    for (; cols->field; cols++) {
        int of_house = !strncmp(cols->field, "house.", 6);
        put(out + n, cols->width, field(of_house ? house : r, cols->field + (of_house ? 6 : 0)));
        n += cols->width;
    }
    return n;
}

static int photo(char *out, int room, const record *person)
{
    char path[1024];
    const char *dir = getenv("AMI_REGISTRY_FILE"), *slash;
    FILE *f;
    int n;
    if (!dir || !*dir) dir = REGISTRY_FILE;
    slash = strrchr(dir, '/');
    snprintf(path, sizeof path, "%.*s%s", slash ? (int)(slash - dir + 1) : 0, dir, field(person, "photo"));
    if (!(f = fopen(path, "rb"))) return -1;
    n = (int)fread(out, 1, (size_t)room, f);
    fclose(f);
    return n;
}

/* Replies of the fixed-layout lookups: 4-byte code, 5-byte return code, 64-byte active field. */
static int lookup(const char *send, char *reply)
{
    char code[5], key[49], reply_code[2], pid[14], cid[17], xxx[TOKEN + 1], first[80], last[80], name[25];
    const record *r = NULL;
    const column *cols = POP;
    int n = 73, i, size;
    take(code, send, 0, 4); take(key, send, 17, 48); take(reply_code, send, 65, 1);
    take(pid, send, 128, 13); take(cid, send, 141, 16); take(xxx, send, 157, TOKEN);
    memset(reply, ' ', 73);
    memcpy(reply, code, 4);
    memcpy(reply + 9, send + 67, 61);
    if (!issued(keys, key_count, pid, cid, xxx)) { memcpy(reply + 4, "00201", 5); return n; }
    if (!strcmp(code, "0102")) {
        take(name, send, 17, 24); to_utf8(first, name);
        take(name, send, 41, 24); to_utf8(last, name);
        for (i = 0; i < record_count && !r; i++)
            if (!strcmp(records[i].kind, "person") && !strcmp(field(&records[i], "firstName"), first)
                && !strcmp(field(&records[i], "lastName"), last)) r = &records[i];
    } else r = find(strcmp(code, "0105") ? "person" : "house", key);
    if (!r) { memcpy(reply + 4, "00101", 5); return n; }
    memcpy(reply + 4, "00000", 5);
    if (!strcmp(code, "0302")) {
        memset(reply + n, ' ', 32);
        snprintf(name, sizeof name, "%s-%s", r->key, xxx + TOKEN - 8);
        memcpy(reply + n, name, strlen(name));
        memset(reply + n + 32, 0, 40005);
        if ((size = photo(reply + n + 37, 40000, r)) < 0) { memcpy(reply + 4, "00101", 5); return 73; }
        snprintf(name, sizeof name, "%-5d", size);
        memcpy(reply + n + 32, name, 5);
        return n + 37 + 40000;
    }
    if (!strcmp(code, "0105")) cols = HOUSE;
    else if (!strcmp(code, "0205")) cols = ENGLISH;
    else if (!strcmp(reply_code, "1")) cols = POP_CODE;
    return n + put_columns(reply + n, cols, r);
}

static int json_text(char *out, const char *s)
{
    int n = 0;
    out[n++] = '"';
    for (; *s; s++) {
        if (*s == '"' || *s == '\\') out[n++] = '\\';
        if ((unsigned char)*s >= 0x20) out[n++] = *s;
    }
    out[n++] = '"';
    return n;
}

/* A record's fields as JSON members, after any given so far. */
static int json_fields(char *out, const record *r)
{
    int i, n = 0;
    for (i = 0; i < r->n; i++) {
        if (n || out[-1] != '{') out[n++] = ',';
        n += json_text(out + n, r->name[i]);
        out[n++] = ':';
        n += json_text(out + n, r->value[i]);
    }
    return n;
}

static void url_decode(char *out, const char *in, size_t len)
{
    size_t i;
    for (i = 0; i < len; i++) {
        unsigned v;
        if (in[i] == '+') *out++ = ' ';
        else if (in[i] == '%' && i + 2 < len && sscanf(in + i + 1, "%2x", &v) == 1) { *out++ = (char)v; i += 2; }
        else *out++ = in[i];
    }
    *out = 0;
}

static void query_value(char *out, const char *query, const char *name)
{
    size_t len = strlen(name);
    const char *p = query;
    *out = 0;
    for (; p; p = strchr(p, '&') ? strchr(p, '&') + 1 : NULL)
        if (!strncmp(p, name, len) && p[len] == '=') { url_decode(out, p + len + 1, strcspn(p + len + 1, "&")); return; }
}

/* Replies of 5000/6000: request code, ReturnStatus5, JSON. */
static int json_lookup(const char *send, int send_size, char *reply)
{
    char message[4096], key[TOKEN + 1], service[11], *target, *out = reply + 10;
    const record *r;
    int i, n = 0, total = 0, wanted;
    snprintf(message, sizeof message, "%.*s", send_size, send);
    memcpy(reply, message, 4);
    memcpy(reply + 4, "00101", 5);
    reply[9] = '{';
    if (strlen(message) < 4 + TOKEN + 10) { memcpy(reply + 4, "00301", 5); return 9; }
    take(key, message, 4, TOKEN);
    if (!issued(keys, key_count, NULL, NULL, key)) { memcpy(reply + 4, "00201", 5); return 9; }
    snprintf(service, sizeof service, "%.10s", message + 4 + TOKEN);
    target = message + 4 + TOKEN + 10;
    r = find("person", target);
    if (!strcmp(service, "0002301042")) {
        char first[256], last[256], number[32];
        query_value(first, target, "firstName");
        query_value(last, target, "lastName");
        query_value(number, target, "recordNumber");
        wanted = atoi(number) > 0 ? atoi(number) : 1;
        for (i = 0, r = NULL; i < record_count; i++)
            if (!strcmp(records[i].kind, "person") && !strcmp(field(&records[i], "firstName"), first)
                && !strcmp(field(&records[i], "lastName"), last) && ++total == wanted) r = &records[i];
        if (!r) return 9;
        n = json_fields(out, r);
        n += sprintf(out + n, ",\"pid\":\"%s\",\"recordNumber\":\"%d\",\"totalRecord\":\"%d\"", r->key, wanted, total);
    } else if (!r) return 9;
    else if (!strcmp(service, "0002301001")) n = json_fields(out, r);
    else if (!strcmp(service, "0002301027")) {
        if (!(r = find("house", field(r, "houseID")))) return 9;
        n = json_fields(out, r);
        n += sprintf(out + n, ",\"houseID\":\"%s\"", r->key);
    } else if (!strcmp(service, "0040801001") || !strcmp(service, "0040801002")) {
        const char *kind = service[9] == '1' ? "foundation" : "association";
        n = sprintf(out, "\"allName\":[");
        for (i = 0; i < record_count; i++)
            if (!strcmp(records[i].kind, kind) && !strcmp(records[i].key, target)) {
                if (total++) out[n++] = ',';
                out[n++] = '{';
                n += json_fields(out + n, &records[i]);
                out[n++] = '}';
            }
        n += sprintf(out + n, "],\"total\":\"%d\",\"remark\":\"\",\"processTimestamp\":\"\"", total);
    } else { memcpy(reply + 4, "00301", 5); return 9; }
    memcpy(reply + 4, "00000", 5);
    out[n++] = '}';
    return 10 + n;
}

short AMI_SESSION(const char *session_name, int *name_size)
{
    snprintf(session, sizeof session, "%.*s", *name_size, session_name);
    return 0;
}

short AMI_REQUEST(char *host_name, const char *send_data, int *send_size, char *reply_data, int *reply_max, int *reply_size, int *time_limit, int *status)
{
    static char reply[65536];
    char code[5], pid[14], cid[17], token[TOKEN + 1];
    int n = 0;
    (void)host_name; (void)time_limit;
    *reply_size = 0;
    if (*send_size < 4) { *status = 1; return -1; }
    pthread_mutex_lock(&lock);
    take(code, send_data, 0, 4);
    if (!load_registry()) *status = 2;
    else if (!strcmp(code, "9080") && *send_size >= 33) {
        take(pid, send_data, 4, 13); take(cid, send_data, 17, 16);
        memcpy(reply, "9080", 4);
        memset(reply + 9, ' ', TOKEN);
        if (strlen(pid) != 13 || strspn(pid, "0123456789") != 13 || !*cid) memcpy(reply + 4, "00301", 5);
        else {
            fresh_token(token);
            remember(randoms, &random_count, pid, cid, token);
            memcpy(reply + 4, "00000", 5);
            memcpy(reply + 9, token, TOKEN);
        }
        n = 9 + TOKEN;
        *status = 0;
    } else if (!strcmp(code, "9081") && *send_size >= 320) {
        issue *it;
        char envelope[256];
        take(pid, send_data, 4, 13); take(cid, send_data, 17, 16); take(token, send_data, 33, TOKEN);
        take(envelope, send_data, 65, 255);
        memcpy(reply, "9081", 4);
        memset(reply + 9, ' ', 2 * TOKEN);
        if (!strchr(envelope, ':') || atoi(envelope) <= 0 || (int)strlen(strchr(envelope, ':') + 1) != atoi(envelope))
            memcpy(reply + 4, "00301", 5);
        else if (!(it = issued(randoms, random_count, pid, cid, token))) memcpy(reply + 4, "00202", 5);
        else {
            it->token[0] = 0;
            fresh_token(token);
            remember(keys, &key_count, pid, cid, token);
            memcpy(reply + 4, "00000", 5);
            memcpy(reply + 9, token, TOKEN);
        }
        n = 9 + 2 * TOKEN;
        *status = 0;
    } else if (strlen(code) == 4 && strstr("0101 0102 0105 0205 0302", code) && *send_size >= 189) {
        n = lookup(send_data, reply);
        *status = 0;
    } else if (!strcmp(code, "5000") || !strcmp(code, "6000")) {
        n = json_lookup(send_data, *send_size, reply);
        *status = 0;
    } else *status = 1;
    if (*status == 0 && n > *reply_max) *status = 3;
    if (*status == 0) memcpy(reply_data, reply, (size_t)(*reply_size = n));
    pthread_mutex_unlock(&lock);
    return *status ? -1 : 0;
}
