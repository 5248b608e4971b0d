/*
 * Stands in for Windows' DDEML (the DDE functions of user32.dll) and for the DDE source program
 * that DDE_Control talks to; neither is to be had here. It is C only because DllImport can load
 * nothing but a native library: built as libuser32.so beside DdeDataApp.exe, it is what
 * DllImport("user32.dll") finds under Mono. It exports just what DDE_Control calls at run time.
 *
 * It serves one service and topic from the text file that DDE_SERVER_FILE names. The first line
 * is "Service|Topic"; each further line is "item|value", the value being the rest of the line.
 * The file is read again at each request. A thread of each instance reads it about every 200 ms
 * and sends each advise loop whose item's value changed to the instance's callback.
 */
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>

#define XTYP_ADVDATA 0x4010
#define XTYP_ADVSTART 0x1030
#define XTYP_ADVSTOP 0x8040
#define XTYP_REQUEST 0x20B0
#define CF_TEXT 1
#define EC_DISABLE 8
#define DMLERR_NOTPROCESSED 0x4009
#define DMLERR_NO_CONV_ESTABLISHED 0x400A
#define DMLERR_SYS_ERROR 0x400F
#define MAX 64 /* instances, and conversations; both are numbered from 1 */

typedef intptr_t (*Callback)(int, int, intptr_t, intptr_t, intptr_t, intptr_t, intptr_t, intptr_t);

struct instance { int used, running, last_error; Callback callback; pthread_t thread; };
struct conv { int inst, disabled; intptr_t topic; };  /* inst is 0 while the slot is free */
struct link { int conv; intptr_t item; char *value; }; /* conv is 0 while the slot is free */
struct data { int size; char bytes[]; };

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static struct instance instances[MAX + 1];
static struct conv convs[MAX + 1];
static struct link *links;
static int link_count;
static char **strings; /* a string handle is its index + 1 */
static int string_count;

/* A copy of item's value in the file, or of its first line for a NULL item; NULL when absent. */
static char *file_value(const char *item)
{
    const char *name = getenv("DDE_SERVER_FILE");
    FILE *f = name ? fopen(name, "r") : NULL;
    char *line = NULL, *found = NULL, *bar;
    size_t cap = 0;
    ssize_t n;
    int first = 1;
    if (!f) return NULL;
    while (!found && (n = getline(&line, &cap, f)) >= 0) {
        while (n > 0 && (line[n - 1] == '\n' || line[n - 1] == '\r')) line[--n] = 0;
        if (first) {
            first = 0;
            if (!item) found = strdup(line);
        } else if (item && (bar = strchr(line, '|')) && (size_t)(bar - line) == strlen(item)
                   && !strncmp(line, item, bar - line)) {
            found = strdup(bar + 1);
        }
    }
    free(line);
    fclose(f);
    return found;
}

static const char *string_of(intptr_t hsz)
{
    return hsz >= 1 && hsz <= string_count ? strings[hsz - 1] : NULL;
}

static intptr_t new_data(const char *text)
{
    int size = strlen(text);
    struct data *d = malloc(sizeof(struct data) + size);
    d->size = size;
    memcpy(d->bytes, text, size);
    return (intptr_t)d;
}

static int valid_conv(intptr_t hConv)
{
    return hConv >= 1 && hConv <= MAX && convs[hConv].inst;
}

/* Ends the advise loops of conv, or only the one for item when item is not 0. */
static int remove_links(int conv, intptr_t item)
{
    int removed = 0;
    for (int i = 0; i < link_count; i++) {
        if (links[i].conv == conv && (!item || links[i].item == item)) {
            free(links[i].value);
            links[i].conv = 0;
            removed = 1;
        }
    }
    return removed;
}

static void add_link(int conv, intptr_t item, const char *value)
{
    int i = 0;
    while (i < link_count && links[i].conv) i++;
    if (i == link_count) links = realloc(links, ++link_count * sizeof(struct link));
    links[i] = (struct link){conv, item, strdup(value)};
}

static void *advise_thread(void *arg)
{
    int inst = (int)(intptr_t)arg;
    for (;;) {
        usleep(200000);
        pthread_mutex_lock(&lock);
        for (int i = 0; instances[inst].running && i < link_count; i++) {
            struct link *l = &links[i];
            if (!l->conv || convs[l->conv].inst != inst || convs[l->conv].disabled) continue;
            char *value = file_value(string_of(l->item));
            if (value && strcmp(value, l->value)) {
                free(l->value);
                l->value = strdup(value);
                int conv = l->conv;
                intptr_t topic = convs[conv].topic, item = l->item, data = new_data(value);
                Callback callback = instances[inst].callback;
                /* The callback calls back into this library, so the lock is let go meanwhile. */
                pthread_mutex_unlock(&lock);
                callback(XTYP_ADVDATA, CF_TEXT, conv, topic, item, data, 0, 0);
                free((void *)data);
                pthread_mutex_lock(&lock);
            }
            free(value);
        }
        int running = instances[inst].running;
        pthread_mutex_unlock(&lock);
        if (!running) return NULL;
    }
}

int DdeInitialize(int *pidInst, Callback pfnCallback, int afCmd, int ulRes)
{
    pthread_mutex_lock(&lock);
    int inst = 1;
    while (inst <= MAX && instances[inst].used) inst++;
    if (inst > MAX) {
        pthread_mutex_unlock(&lock);
        return DMLERR_SYS_ERROR;
    }
    instances[inst] = (struct instance){1, 1, 0, pfnCallback};
    pthread_create(&instances[inst].thread, NULL, advise_thread, (void *)(intptr_t)inst);
    *pidInst = inst;
    pthread_mutex_unlock(&lock);
    return 0;
}

int DdeUninitialize(int idInst)
{
    pthread_mutex_lock(&lock);
    if (idInst < 1 || idInst > MAX || !instances[idInst].running) {
        pthread_mutex_unlock(&lock);
        return 0;
    }
    instances[idInst].running = 0;
    for (int c = 1; c <= MAX; c++) {
        if (convs[c].inst == idInst) {
            remove_links(c, 0);
            convs[c].inst = 0;
        }
    }
    pthread_t thread = instances[idInst].thread;
    pthread_mutex_unlock(&lock);
    if (!pthread_equal(thread, pthread_self())) pthread_join(thread, NULL);
    pthread_mutex_lock(&lock);
    instances[idInst].used = 0;
    pthread_mutex_unlock(&lock);
    return 1;
}

int DdeGetLastError(int idInst)
{
    pthread_mutex_lock(&lock);
    int error = 0;
    if (idInst >= 1 && idInst <= MAX) {
        error = instances[idInst].last_error;
        instances[idInst].last_error = 0;
    }
    pthread_mutex_unlock(&lock);
    return error;
}

intptr_t DdeCreateStringHandle(int idInst, const char *psz, int iCodePage)
{
    if (!psz) return 0;
    pthread_mutex_lock(&lock);
    int i = 0;
    while (i < string_count && strcmp(strings[i], psz)) i++;
    if (i == string_count) {
        strings = realloc(strings, ++string_count * sizeof(char *));
        strings[i] = strdup(psz);
    }
    pthread_mutex_unlock(&lock);
    return i + 1;
}

/* Handles stand for their text for the library's whole life, so there is nothing to free. */
int DdeFreeStringHandle(int idInst, intptr_t hsz)
{
    return 1;
}

int DdeQueryString(int idInst, intptr_t hsz, char *psz, int cchMax, int iCodePage)
{
    pthread_mutex_lock(&lock);
    const char *text = string_of(hsz);
    int length = text ? strlen(text) : 0;
    if (psz && cchMax > 0) {
        if (length > cchMax - 1) length = cchMax - 1;
        memcpy(psz, text ? text : "", length);
        psz[length] = 0;
    }
    pthread_mutex_unlock(&lock);
    return length;
}

intptr_t DdeConnect(int idInst, intptr_t hszService, intptr_t hszTopic, void *pCC)
{
    pthread_mutex_lock(&lock);
    const char *service = string_of(hszService), *topic = string_of(hszTopic);
    char *served = file_value(NULL), wanted[512];
    int conv = 0;
    snprintf(wanted, sizeof wanted, "%s|%s", service ? service : "", topic ? topic : "");
    if (served && !strcasecmp(served, wanted)) {
        conv = 1;
        while (conv <= MAX && convs[conv].inst) conv++;
        if (conv > MAX) conv = 0;
        else convs[conv] = (struct conv){idInst, 0, hszTopic};
    }
    if (!conv && idInst >= 1 && idInst <= MAX) instances[idInst].last_error = DMLERR_NO_CONV_ESTABLISHED;
    free(served);
    pthread_mutex_unlock(&lock);
    return conv;
}

int DdeDisconnect(intptr_t hConv)
{
    pthread_mutex_lock(&lock);
    int ok = valid_conv(hConv);
    if (ok) {
        remove_links(hConv, 0);
        convs[hConv].inst = 0;
    }
    pthread_mutex_unlock(&lock);
    return ok;
}

/* EC_DISABLE holds back the advise data of hConv, or of every conversation of idInst when hConv
 * is 0; any other command lets it go on. */
int DdeEnableCallback(int idInst, intptr_t hConv, int wCmd)
{
    pthread_mutex_lock(&lock);
    for (int c = 1; c <= MAX; c++) {
        if (convs[c].inst == idInst && (!hConv || hConv == c)) convs[c].disabled = wCmd == EC_DISABLE;
    }
    pthread_mutex_unlock(&lock);
    return 1;
}

/* pData means nothing to the three transactions served, so it is not read. */
intptr_t DdeClientTransaction(void *pData, int cbData, intptr_t hConv, intptr_t hszItem, int wFmt,
                              int wType, int dwTimeout, int *pdwResult)
{
    pthread_mutex_lock(&lock);
    intptr_t result = 0;
    if (valid_conv(hConv)) {
        const char *item = string_of(hszItem);
        char *value = item ? file_value(item) : NULL;
        if (wType == XTYP_REQUEST && value) {
            result = new_data(value);
        } else if (wType == XTYP_ADVSTART && value) {
            add_link(hConv, hszItem, value);
            result = 1;
        } else if (wType == XTYP_ADVSTOP) {
            result = remove_links(hConv, hszItem);
        }
        if (!result) instances[convs[hConv].inst].last_error = DMLERR_NOTPROCESSED;
        free(value);
    }
    pthread_mutex_unlock(&lock);
    return result;
}

int DdeGetData(intptr_t hData, unsigned char *pDst, int cbMax, int cbOff)
{
    struct data *d = (struct data *)hData;
    if (!d) return 0;
    if (!pDst) return d->size;
    int n = d->size - cbOff;
    if (n > cbMax) n = cbMax;
    if (n < 0) n = 0;
    memcpy(pDst, d->bytes + cbOff, n);
    return n;
}

int DdeFreeDataHandle(intptr_t hData)
{
    free((void *)hData);
    return 1;
}
