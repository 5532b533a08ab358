/*
 * Stand-in for winscard.dll, the Windows PC/SC card reader interface (a device), so the smart
 * card library runs under Mono with no reader attached. Readers are folders under the directory
 * that SCARD_READER_DIR names; a card is in a reader while its folder holds a file named "card"
 * (see cardreader.h). Only the calls the library makes, with Windows' types and values: DWORD and
 * results are 32 bits, contexts and card handles pointer-size.
 */
#include <dirent.h>
#include <pthread.h>
#include <stdint.h>
#include <time.h>
#include "cardreader.h"

#define SCARD_S_SUCCESS 0
#define SCARD_E_INVALID_HANDLE 0x80100003
#define SCARD_E_INVALID_PARAMETER 0x80100004
#define SCARD_E_INVALID_VALUE 0x80100011
#define SCARD_E_INSUFFICIENT_BUFFER 0x80100008
#define SCARD_E_UNKNOWN_READER 0x80100009
#define SCARD_E_TIMEOUT 0x8010000A
#define SCARD_E_NO_MEMORY 0x80100006
#define SCARD_E_NO_READERS_AVAILABLE 0x8010002E
#define SCARD_E_UNSUPPORTED_FEATURE 0x80100022
#define SCARD_W_REMOVED_CARD 0x80100069

#define SCARD_STATE_UNAWARE 0x0000
#define SCARD_STATE_IGNORE 0x0001
#define SCARD_STATE_CHANGED 0x0002
#define SCARD_STATE_UNKNOWN 0x0004
#define SCARD_STATE_EMPTY 0x0010
#define SCARD_STATE_PRESENT 0x0020

#define SCARD_SHARE_DIRECT 3
#define SCARD_PROTOCOL_T0 1
#define SCARD_PROTOCOL_T1 2
#define SCARD_ATTR_VENDOR_IFD_SERIAL_NO 0x00010103
#define INFINITE 0xFFFFFFFF

#define MAX_HANDLES 256
#define CONTEXT_BASE 0x10000
#define CARD_BASE 0x20000

typedef struct {
    const char *szReader;
    void *pvUserData;
    uint32_t dwCurrentState;
    uint32_t dwEventState;
    uint32_t cbAtr;
    unsigned char rgbAtr[36];
} SCARD_READERSTATEA;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static int contexts[MAX_HANDLES];
/* A card handle belongs to a context and names its reader; its slot is free while context is 0. */
static intptr_t card_context[MAX_HANDLES];
static char card_reader[MAX_HANDLES][256];

static int context_valid(intptr_t context)
{
    int valid;
    pthread_mutex_lock(&lock);
    valid = context >= CONTEXT_BASE && context < CONTEXT_BASE + MAX_HANDLES
        && contexts[context - CONTEXT_BASE];
    pthread_mutex_unlock(&lock);
    return valid;
}

uint32_t SCardEstablishContext(uint32_t scope, void *reserved1, void *reserved2, intptr_t *context)
{
    int i;
    if (context == NULL)
        return SCARD_E_INVALID_PARAMETER;
    pthread_mutex_lock(&lock);
    for (i = 0; i < MAX_HANDLES && contexts[i]; i++)
        ;
    if (i < MAX_HANDLES)
        contexts[i] = 1;
    pthread_mutex_unlock(&lock);
    if (i == MAX_HANDLES)
        return SCARD_E_NO_MEMORY;
    *context = CONTEXT_BASE + i;
    return SCARD_S_SUCCESS;
}

/* Releasing a context also drops the card handles connected through it. */
uint32_t SCardReleaseContext(intptr_t context)
{
    int i;
    if (!context_valid(context))
        return SCARD_E_INVALID_HANDLE;
    pthread_mutex_lock(&lock);
    contexts[context - CONTEXT_BASE] = 0;
    for (i = 0; i < MAX_HANDLES; i++)
        if (card_context[i] == context)
            card_context[i] = 0;
    pthread_mutex_unlock(&lock);
    return SCARD_S_SUCCESS;
}

static int count_readers(char *list, uint32_t size, uint32_t *length)
{
    struct dirent **names;
    int n, i, count = 0;
    uint32_t used = 0;
    n = scandir(reader_dir(), &names, NULL, alphasort);
    for (i = 0; i < n; i++) {
        const char *name = names[i]->d_name;
        if (reader_exists(name)) {
            size_t len = strlen(name) + 1;
            if (list != NULL && used + len < size)
                memcpy(list + used, name, len);
            used += len;
            count++;
        }
        free(names[i]);
    }
    if (n >= 0)
        free(names);
    *length = used + 1;
    if (list != NULL && used < size)
        list[used] = '\0';
    return count;
}

/* Reader names as a multi-string: each ends in a NUL and one more NUL ends the list. */
uint32_t SCardListReadersA(intptr_t context, const char *groups, char *readers, uint32_t *length)
{
    uint32_t needed;
    if (length == NULL)
        return SCARD_E_INVALID_PARAMETER;
    if (context != 0 && !context_valid(context))
        return SCARD_E_INVALID_HANDLE;
    if (count_readers(NULL, 0, &needed) == 0)
        return SCARD_E_NO_READERS_AVAILABLE;
    if (readers == NULL) {
        *length = needed;
        return SCARD_S_SUCCESS;
    }
    if (*length < needed) {
        *length = needed;
        return SCARD_E_INSUFFICIENT_BUFFER;
    }
    count_readers(readers, *length, &needed);
    *length = needed;
    return SCARD_S_SUCCESS;
}

static uint32_t reader_state(const char *reader)
{
    if (!reader_exists(reader))
        return SCARD_STATE_UNKNOWN | SCARD_STATE_IGNORE;
    return card_present(reader) ? SCARD_STATE_PRESENT : SCARD_STATE_EMPTY;
}

/*
 * Returns as soon as a reader's state differs from the caller's dwCurrentState (at once for
 * SCARD_STATE_UNAWARE), setting SCARD_STATE_CHANGED, or with SCARD_E_TIMEOUT after timeout ms.
 * With no reader folder at all it answers SCARD_E_NO_READERS_AVAILABLE, as Windows does.
 */
uint32_t SCardGetStatusChangeA(intptr_t context, uint32_t timeout, SCARD_READERSTATEA *states,
                               uint32_t count)
{
    struct timespec start, now, pause = { 0, 100 * 1000 * 1000 };
    uint32_t i, state, length, changed;
    if (!context_valid(context))
        return SCARD_E_INVALID_HANDLE;
    if (states == NULL && count > 0)
        return SCARD_E_INVALID_PARAMETER;
    for (i = 0; i < count; i++)
        if (states[i].szReader == NULL)
            return SCARD_E_INVALID_VALUE;
    clock_gettime(CLOCK_MONOTONIC, &start);
    for (;;) {
        if (count_readers(NULL, 0, &length) == 0)
            return SCARD_E_NO_READERS_AVAILABLE;
        changed = 0;
        for (i = 0; i < count; i++) {
            state = reader_state(states[i].szReader);
            if (states[i].dwCurrentState == SCARD_STATE_UNAWARE
                || (states[i].dwCurrentState & ~SCARD_STATE_CHANGED) != state) {
                state |= SCARD_STATE_CHANGED;
                changed = 1;
            }
            states[i].dwEventState = state;
            states[i].cbAtr = 0;
        }
        if (changed)
            return SCARD_S_SUCCESS;
        clock_gettime(CLOCK_MONOTONIC, &now);
        if (timeout != INFINITE && (uint64_t)(now.tv_sec - start.tv_sec) * 1000
                + (now.tv_nsec - start.tv_nsec) / 1000000 >= timeout)
            return SCARD_E_TIMEOUT;
        nanosleep(&pause, NULL);
    }
}

/* A direct connection needs only the reader; the others need a card in it. */
uint32_t SCardConnectA(intptr_t context, const char *reader, uint32_t share, uint32_t protocols,
                       intptr_t *card, uint32_t *protocol)
{
    int i;
    if (!context_valid(context))
        return SCARD_E_INVALID_HANDLE;
    if (reader == NULL || card == NULL || protocol == NULL)
        return SCARD_E_INVALID_PARAMETER;
    if (!reader_exists(reader))
        return SCARD_E_UNKNOWN_READER;
    if (share != SCARD_SHARE_DIRECT && !card_present(reader))
        return SCARD_W_REMOVED_CARD;
    pthread_mutex_lock(&lock);
    for (i = 0; i < MAX_HANDLES && card_context[i] != 0; i++)
        ;
    if (i < MAX_HANDLES) {
        card_context[i] = context;
        snprintf(card_reader[i], sizeof(card_reader[i]), "%s", reader);
    }
    pthread_mutex_unlock(&lock);
    if (i == MAX_HANDLES)
        return SCARD_E_NO_MEMORY;
    *card = CARD_BASE + i;
    if (share == SCARD_SHARE_DIRECT)
        *protocol = 0;
    else
        *protocol = (protocols & SCARD_PROTOCOL_T1) ? SCARD_PROTOCOL_T1 : SCARD_PROTOCOL_T0;
    return SCARD_S_SUCCESS;
}

/* The reader's serial number is its folder name; no other attribute is kept. */
uint32_t SCardGetAttrib(intptr_t card, uint32_t attribute, unsigned char *buffer, uint32_t *length)
{
    char reader[256];
    uint32_t needed;
    int valid;
    if (length == NULL)
        return SCARD_E_INVALID_PARAMETER;
    pthread_mutex_lock(&lock);
    valid = card >= CARD_BASE && card < CARD_BASE + MAX_HANDLES && card_context[card - CARD_BASE];
    if (valid)
        memcpy(reader, card_reader[card - CARD_BASE], sizeof(reader));
    pthread_mutex_unlock(&lock);
    if (!valid)
        return SCARD_E_INVALID_HANDLE;
    if (attribute != SCARD_ATTR_VENDOR_IFD_SERIAL_NO)
        return SCARD_E_UNSUPPORTED_FEATURE;
    if (!reader_exists(reader))
        return SCARD_W_REMOVED_CARD;
    needed = strlen(reader);
    if (buffer == NULL || *length < needed) {
        *length = needed;
        return buffer == NULL ? SCARD_S_SUCCESS : SCARD_E_INSUFFICIENT_BUFFER;
    }
    memcpy(buffer, reader, needed);
    *length = needed;
    return SCARD_S_SUCCESS;
}
