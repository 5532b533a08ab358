/*
 * Shared by the card reader stand-ins (winscard.c, cardprovider.c): where the readers are.
 * A reader is a folder under the directory that SCARD_READER_DIR names (default
 * /tmp/smartcard-readers); a card is in that reader while the folder holds a file named "card",
 * whose first line is the card's PIN.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

#define DEFAULT_READER_DIR "/tmp/smartcard-readers"
#define CARD_FILE "card"

static const char *reader_dir(void)
{
    const char *dir = getenv("SCARD_READER_DIR");
    return (dir != NULL && dir[0] != '\0') ? dir : DEFAULT_READER_DIR;
}

/* Puts the path of a reader's folder, or of the card file in it when card is non-zero, in buf. */
static void reader_path(char *buf, size_t size, const char *reader, int card)
{
    if (card)
        snprintf(buf, size, "%s/%s/%s", reader_dir(), reader, CARD_FILE);
    else
        snprintf(buf, size, "%s/%s", reader_dir(), reader);
}

static int reader_exists(const char *reader)
{
    char path[4096];
    struct stat st;
    if (reader[0] == '\0' || reader[0] == '.' || strchr(reader, '/') != NULL)
        return 0;
    reader_path(path, sizeof(path), reader, 0);
    return stat(path, &st) == 0 && S_ISDIR(st.st_mode);
}

static int card_present(const char *reader)
{
    char path[4096];
    struct stat st;
    if (!reader_exists(reader))
        return 0;
    reader_path(path, sizeof(path), reader, 1);
    return stat(path, &st) == 0 && S_ISREG(st.st_mode);
}
