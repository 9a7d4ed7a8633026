/*
 * Stand-in for the fiscal printer and its vendor library GalteDorComm.dll: not the printer.
 * It exports only the functions that z_Communication calls and answers them from a reply table,
 * one line each: name|params|code|reply ('#' starts a comment, \t in params and reply is a tab,
 * params * matches any). SendCommand looks up its command name and params, the other exports
 * their own name and their arguments after the handle joined by '|'. The first matching line
 * gives the return code and the reply; no line gives code 0 and an empty reply.
 * The table is GalteDorComm.table beside this library, or the file that GALTEDOR_DEVICE names;
 * it is read again at every connect. CheckLicence is always refused (901). A connect to port or
 * device number 0 or below fails (handle 0, GetLastComError then 108).
 * Every call is written as one line name|params (tabs as \t) to the file that GALTEDOR_LOG
 * names, else to standard error: that is the printer's paper and display.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <libgen.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define MAX_LINES 512
#define MAX_TEXT 2048
#define MAX_CONFIG 32

typedef struct { char name[64]; char params[MAX_TEXT]; int code; char reply[MAX_TEXT]; } Line;

static Line table[MAX_LINES];
static int table_count = -1;
static int last_error = 0;
static char last_reply[MAX_TEXT];
static char config_names[MAX_CONFIG][64], config_values[MAX_CONFIG][MAX_TEXT];
static int config_count = 0;

/* Copies text with "\t" turned into a tab. */
static void unescape(char *to, const char *from, size_t size) {
    size_t n = 0;
    for (; *from && n + 1 < size; from++) {
        if (from[0] == '\\' && from[1] == 't') { to[n++] = '\t'; from++; } else to[n++] = *from;
    }
    to[n] = 0;
}

static void load_table(void) {
    char path[4096];
    const char *device = getenv("GALTEDOR_DEVICE");
    if (device && *device) {
        snprintf(path, sizeof path, "%s", device);
    } else {
        char library[4096];
        Dl_info info;
        dladdr((void *)load_table, &info);
        snprintf(library, sizeof library, "%s", info.dli_fname);
        snprintf(path, sizeof path, "%s/GalteDorComm.table", dirname(library));
    }
    table_count = 0;
    FILE *file = fopen(path, "r");
    if (!file) return;
    char text[3 * MAX_TEXT];
    while (table_count < MAX_LINES && fgets(text, sizeof text, file)) {
        text[strcspn(text, "\r\n")] = 0;
        if (text[0] == '#' || !strchr(text, '|')) continue;
        /* name is the first field, reply the last and code the one before it: params may hold '|'. */
        char *first = strchr(text, '|'), *last = strrchr(text, '|');
        *last = 0;
        char *code = strrchr(text, '|');
        if (code <= first) continue;
        *first = 0; *code = 0;
        Line *line = &table[table_count++];
        snprintf(line->name, sizeof line->name, "%.63s", text);
        unescape(line->params, first + 1, sizeof line->params);
        line->code = atoi(code + 1);
        unescape(line->reply, last + 1, sizeof line->reply);
    }
    fclose(file);
}

static void log_call(const char *name, const char *params) {
    const char *path = getenv("GALTEDOR_LOG");
    FILE *log = (path && *path) ? fopen(path, "a") : stderr;
    if (!log) return;
    fprintf(log, "%s|", name);
    for (; *params; params++) {
        if (*params == '\t') fputs("\\t", log); else fputc(*params, log);
    }
    fputc('\n', log);
    if (log != stderr) fclose(log);
}

/* Logs the call, then answers it from the table; the reply is kept for GetLastCommandResponse. */
static int answer(const char *name, const char *params) {
    if (!params) params = "";
    log_call(name, params);
    if (table_count < 0) load_table();
    last_reply[0] = 0;
    if (strcmp(name, "CheckLicence") == 0) return 901;
    for (int i = 0; i < table_count; i++) {
        if (strcmp(table[i].name, name) == 0 && (strcmp(table[i].params, "*") == 0 || strcmp(table[i].params, params) == 0)) {
            snprintf(last_reply, sizeof last_reply, "%s", table[i].reply);
            return table[i].code;
        }
    }
    return 0;
}

/* Answers an export from its name and its arguments formatted by format, joined by '|'. */
static int answer_call(const char *name, const char *format, ...) {
    char params[MAX_TEXT];
    va_list args;
    va_start(args, format);
    vsnprintf(params, sizeof params, format, args);
    va_end(args);
    return answer(name, params);
}

static int connect_device(const char *name, int number, const char *params) {
    load_table();
    answer(name, params);
    last_error = number > 0 ? 0 : 108;
    return number > 0 ? 1 : 0;
}

int ConnectUSB(int number) {
    char params[32];
    snprintf(params, sizeof params, "%d", number);
    return connect_device("ConnectUSB", number, params);
}

int ConnectRS232(int port, int speed, unsigned char mode) {
    char params[64];
    snprintf(params, sizeof params, "%d|%d|%d", port, speed, mode);
    return connect_device("ConnectRS232", port, params);
}

int Disconnect(int handle) { return answer("Disconnect", ""); }

int GetLastComError(int handle) {
    answer("GetLastComError", "");
    return last_error;
}

int SetConfigValue(int handle, const char *name, const char *value) {
    int i = 0;
    answer_call("SetConfigValue", "%s|%s", name, value);
    while (i < config_count && strcmp(config_names[i], name) != 0) i++;
    if (i == MAX_CONFIG) return -1;
    if (i == config_count) snprintf(config_names[config_count++], 64, "%s", name);
    snprintf(config_values[i], MAX_TEXT, "%s", value);
    return 0;
}

int GetConfigValue(int handle, const char *name, char *value, int size) {
    answer_call("GetConfigValue", "%s", name);
    if (size > 0) value[0] = 0;
    for (int i = 0; i < config_count; i++) {
        if (strcmp(config_names[i], name) == 0 && size > 0) snprintf(value, size, "%s", config_values[i]);
    }
    return 0;
}

int SendCommand(int handle, const char *name, const char *params) { return answer(name, params); }

int GetLastCommandResponse(int handle, char *reply, int size) {
    char kept[MAX_TEXT];
    snprintf(kept, sizeof kept, "%s", last_reply);
    answer("GetLastCommandResponse", "");
    if (size > 0) snprintf(reply, size, "%s", kept);
    return 0;
}

int BeginSaleReceipt(int handle, const char *id) { return answer("BeginSaleReceipt", id); }

int BeginSimpleInvoice(int handle, const char *id) { return answer("BeginSimpleInvoice", id); }

int EndFiscalReceipt(int handle, unsigned char separation) { return answer_call("EndFiscalReceipt", "%d", separation); }

int SaleItemNum(int handle, int type, const char *name, int price, int quantity, int vat, int unit_price,
                const char *unit, const char *pre_line, const char *post_line) {
    return answer_call("SaleItemNum", "%d|%s|%d|%d|%d|%d|%s|%s|%s", type, name, price, quantity, vat, unit_price,
                       unit, pre_line, post_line);
}

int ItemAdjustNum(int handle, int type, const char *description, int value, int vat, const char *pre_line,
                  const char *post_line) {
    return answer_call("ItemAdjustNum", "%d|%s|%d|%d|%s|%s", type, description, value, vat, pre_line, post_line);
}

int PrintSubtotalNum(int handle, int amount, const char *post_line) {
    return answer_call("PrintSubtotalNum", "%d|%s", amount, post_line);
}

int PaymentNum(int handle, int total, int payment, const char *type, const char *pre_line, const char *post_line) {
    return answer_call("PaymentNum", "%d|%d|%s|%s|%s", total, payment, type, pre_line, post_line);
}

int PrintRecMessage(int handle, int type, const char *message) {
    return answer_call("PrintRecMessage", "%d|%s", type, message);
}

int BeginNonFiscal(int handle) { return answer("BeginNonFiscal", ""); }

int EndNonFiscal(int handle, int separation) { return answer_call("EndNonFiscal", "%d", separation); }

int PrintNormal(int handle, const char *text) { return answer("PrintNormal", text); }
