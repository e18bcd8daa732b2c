/* Stand-in for Windows' netapi32.dll, built into libnetapi32.so so that Mono finds it.
 * Only NetServerEnum (level 101) and NetApiBufferFree. The computers come from the text file
 * named by NETAPI32_COMPUTERS, one line a computer:
 *   name domain platform_id version_major version_minor type_hex comment...
 * Strings are handed on as UTF-16, each byte of the file widened to one code unit (ASCII). */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define ERROR_NO_BROWSER_SERVERS_FOUND 6118

typedef struct {
    uint32_t platform_id;
    uint16_t *name;
    uint32_t version_major;
    uint32_t version_minor;
    uint32_t type;
    uint16_t *comment;
} SERVER_INFO_101;

typedef struct {
    char name[256], domain[256], comment[512];
    unsigned platform, major, minor, type;
} computer;

static uint16_t *widen(const char *text, uint16_t *out)
{
    size_t i = 0;
    do out[i] = (unsigned char)text[i]; while (text[i++]);
    return out + i;
}

int NetServerEnum(const uint16_t *server, uint32_t level, void **bufptr, int32_t prefmaxlen,
                  uint32_t *entriesread, uint32_t *totalentries, uint32_t servertype,
                  const uint16_t *domain, uint32_t *resume_handle)
{
    const char *path = getenv("NETAPI32_COMPUTERS");
    FILE *file = path ? fopen(path, "r") : NULL;
    if (!file)
        return ERROR_NO_BROWSER_SERVERS_FOUND;

    char wanted[256] = "", line[1024];
    for (size_t i = 0; domain && domain[i] && i < sizeof wanted - 1; i++)
        wanted[i] = (char)domain[i];

    computer *list = NULL;
    size_t count = 0, chars = 0;
    while (fgets(line, sizeof line, file)) {
        computer c = {0};
        int used = 0;
        if (sscanf(line, "%255s %255s %u %u %u %x %n", c.name, c.domain, &c.platform, &c.major,
                   &c.minor, &c.type, &used) < 6 || (domain && strcasecmp(c.domain, wanted)))
            continue;
        strncpy(c.comment, line + used, sizeof c.comment - 1);
        c.comment[strcspn(c.comment, "\r\n")] = 0;
        list = realloc(list, (count + 1) * sizeof *list);
        list[count++] = c;
        chars += strlen(c.name) + strlen(c.comment) + 2;
    }
    fclose(file);
    if (!count) {
        free(list);
        return ERROR_NO_BROWSER_SERVERS_FOUND;
    }

    /* One block: the entries first, their strings after them. */
    SERVER_INFO_101 *info = malloc(count * sizeof *info + chars * sizeof(uint16_t));
    uint16_t *text = (uint16_t *)(info + count);
    for (size_t i = 0; i < count; i++) {
        info[i] = (SERVER_INFO_101){list[i].platform, text, list[i].major, list[i].minor,
                                    list[i].type, NULL};
        text = widen(list[i].name, text);
        info[i].comment = text;
        text = widen(list[i].comment, text);
    }
    free(list);
    *bufptr = info;
    *entriesread = *totalentries = (uint32_t)count;
    return 0;
}

int NetApiBufferFree(void *buffer)
{
    free(buffer);
    return 0;
}
