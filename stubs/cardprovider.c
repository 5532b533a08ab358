/*
 * Stand-in for the smart card's crypto provider and Windows' card dialogs: the calls the smart
 * card library makes into advapi32.dll, crypt32.dll, cryptui.dll and scarddlg.dll (host OS
 * pieces). Built once and linked under each of those names. Cards are the reader folders' "card"
 * files (see cardreader.h).
 * CryptAcquireContext succeeds for a reader holding a card; CryptSetProvParam checks a PIN
 * against the card file's first line; CryptGetProvParam(PP_USER_CERTSTORE) gives no store, since
 * Mono cannot wrap a native one; the others answer as Windows does with no store, no certificate
 * and a cancelled dialog. Failures leave the Windows error code in errno, which Mono hands to
 * Marshal.GetLastWin32Error.
 */
#include <errno.h>
#include <pthread.h>
#include <stdint.h>
#include "cardreader.h"

#define PP_KEYEXCHANGE_PIN 32
#define PP_SIGNATURE_PIN 33
#define PP_USER_CERTSTORE 42

#define NTE_BAD_UID 0x80090001
#define NTE_BAD_TYPE 0x8009000A
#define NTE_BAD_KEYSET 0x80090016
#define CRYPT_E_NOT_FOUND 0x80092004
#define E_INVALIDARG 0x80070057
#define ERROR_CANCELLED 1223
#define SCARD_E_UNKNOWN_READER 0x80100009
#define SCARD_E_NO_SMARTCARD 0x8010000C
#define SCARD_E_NO_SUCH_CERTIFICATE 0x8010002C
#define SCARD_W_REMOVED_CARD 0x80100069
#define SCARD_W_WRONG_CHV 0x8010006B
#define SCARD_W_CANCELLED_BY_USER 0x8010006E

#define MAX_HANDLES 256
#define PROV_BASE 0x30000

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
/* A provider handle names the reader whose card it opened; a slot is free while its name is "". */
static char prov_reader[MAX_HANDLES][256];

static int fail(uint32_t error)
{
    errno = (int)error;
    return 0;
}

static int prov_get(intptr_t prov, char *reader)
{
    int valid;
    pthread_mutex_lock(&lock);
    valid = prov >= PROV_BASE && prov < PROV_BASE + MAX_HANDLES && prov_reader[prov - PROV_BASE][0];
    if (valid)
        memcpy(reader, prov_reader[prov - PROV_BASE], 256);
    pthread_mutex_unlock(&lock);
    return valid;
}

/* The container names the reader as \\.\READER\. */
int CryptAcquireContextA(intptr_t *prov, const char *container, const char *provider,
                         uint32_t type, uint32_t flags)
{
    char reader[256];
    size_t len;
    int i;
    if (prov == NULL || container == NULL || strncmp(container, "\\\\.\\", 4) != 0)
        return fail(NTE_BAD_KEYSET);
    snprintf(reader, sizeof(reader), "%s", container + 4);
    len = strlen(reader);
    if (len > 0 && reader[len - 1] == '\\')
        reader[len - 1] = '\0';
    if (!reader_exists(reader))
        return fail(SCARD_E_UNKNOWN_READER);
    if (!card_present(reader))
        return fail(SCARD_E_NO_SMARTCARD);
    pthread_mutex_lock(&lock);
    for (i = 0; i < MAX_HANDLES && prov_reader[i][0]; i++)
        ;
    if (i < MAX_HANDLES)
        memcpy(prov_reader[i], reader, sizeof(reader));
    pthread_mutex_unlock(&lock);
    if (i == MAX_HANDLES)
        return fail(NTE_BAD_KEYSET);
    *prov = PROV_BASE + i;
    errno = 0;
    return 1;
}

int CryptReleaseContext(intptr_t prov, uint32_t flags)
{
    char reader[256];
    if (!prov_get(prov, reader))
        return fail(NTE_BAD_UID);
    pthread_mutex_lock(&lock);
    prov_reader[prov - PROV_BASE][0] = '\0';
    pthread_mutex_unlock(&lock);
    errno = 0;
    return 1;
}

int CryptGetProvParam(intptr_t prov, uint32_t param, unsigned char *data, uint32_t *length,
                      uint32_t flags)
{
    char reader[256];
    if (!prov_get(prov, reader))
        return fail(NTE_BAD_UID);
    if (param != PP_USER_CERTSTORE)
        return fail(NTE_BAD_TYPE);
    if (data != NULL && length != NULL && *length >= sizeof(void *))
        memset(data, 0, sizeof(void *));
    return fail(SCARD_E_NO_SUCH_CERTIFICATE);
}

int CryptSetProvParam(intptr_t prov, uint32_t param, const char *data, uint32_t flags)
{
    char reader[256], path[4096], pin[256] = "";
    FILE *card;
    if (!prov_get(prov, reader))
        return fail(NTE_BAD_UID);
    if (param != PP_KEYEXCHANGE_PIN && param != PP_SIGNATURE_PIN)
        return fail(NTE_BAD_TYPE);
    reader_path(path, sizeof(path), reader, 1);
    card = fopen(path, "r");
    if (card == NULL)
        return fail(SCARD_W_REMOVED_CARD);
    if (fgets(pin, sizeof(pin), card) != NULL)
        pin[strcspn(pin, "\r\n")] = '\0';
    fclose(card);
    if (data == NULL || strcmp(data, pin) != 0)
        return fail(SCARD_W_WRONG_CHV);
    errno = 0;
    return 1;
}

/* No certificate store can be opened here, so none holds a certificate. */
void *CertFindCertificateInStore(void *store, uint32_t encoding, uint32_t findFlags,
                                 uint32_t findType, void *findPara, void *previous)
{
    fail(CRYPT_E_NOT_FOUND);
    return NULL;
}

int CertCloseStore(void *store, uint32_t flags)
{
    errno = 0;
    return 1;
}

/* There is no certificate context to sign with. */
int CryptSignMessage(void *para, int detached, uint32_t count, void *data, void *sizes,
                     unsigned char *blob, uint32_t *blobSize)
{
    return fail(E_INVALIDARG);
}

/* The certificate dialog, cancelled. */
void *CryptUIDlgSelectCertificateFromStore(void *store, void *window, const void *title,
                                           const void *text, uint32_t dontUseColumn,
                                           uint32_t flags, void *reserved)
{
    fail(ERROR_CANCELLED);
    return NULL;
}

/* The card selection dialog, cancelled. */
uint32_t SCardUIDlgSelectCardA(void *dialog)
{
    return SCARD_W_CANCELLED_BY_USER;
}
