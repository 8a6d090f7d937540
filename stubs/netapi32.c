/* Stand-in for Windows' netapi32.dll, a plain file server: NetShareEnum at level 1 lists the
   shares that SHARES_FILE (stubs/shares.txt, set at build time) gives for the named server, as
   SHARE_INFO_1 entries in one buffer that NetApiBufferFree frees. Built by stubs/setup.sh as
   libnetapi32.so, with libnetapi32.DLL.so beside it for the upper-case name. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define ERROR_BAD_NETPATH 53
#define ERROR_INVALID_LEVEL 124
#define MAX_SHARES 64

typedef struct {
    uint16_t *netname;
    uint32_t type;
    uint16_t *remark;
} SHARE_INFO_1;

/* Copies an ASCII text into UTF-16 at out and returns the place after its terminating zero. */
static uint16_t *to_utf16(const char *text, uint16_t *out)
{
    do
        *out++ = (unsigned char)*text;
    while (*text++);
    return out;
}

int NetShareEnum(const uint16_t *server, int level, void **buf, int prefmaxlen,
                 int *entriesread, int *totalentries, int *resume)
{
    char name[256], line[512];
    char share[MAX_SHARES][128], remark[MAX_SHARES][256];
    uint32_t type[MAX_SHARES];
    size_t n = 0, i, size;

    *buf = NULL;
    *entriesread = *totalentries = 0;
    if (level != 1)
        return ERROR_INVALID_LEVEL;
    while (server && *server == '\\')
        server++;
    for (i = 0; server && server[i] && i < sizeof name - 1; i++)
        name[i] = (char)server[i];
    name[i] = 0;

    /* Each line: server|share|type|remark */
    FILE *f = fopen(SHARES_FILE, "r");
    while (f && n < MAX_SHARES && fgets(line, sizeof line, f)) {
        char *srv = strtok(line, "|\r\n"), *sh = strtok(NULL, "|\r\n");
        char *ty = strtok(NULL, "|\r\n"), *rem = strtok(NULL, "\r\n");
        if (srv == NULL || *srv == '#' || ty == NULL || strcasecmp(srv, name) != 0)
            continue;
        snprintf(share[n], sizeof share[n], "%s", sh);
        snprintf(remark[n], sizeof remark[n], "%s", rem ? rem : "");
        type[n++] = (uint32_t)strtoul(ty, NULL, 0);
    }
    if (f)
        fclose(f);
    if (n == 0)
        return ERROR_BAD_NETPATH;

    size = n * sizeof(SHARE_INFO_1);
    for (i = 0; i < n; i++)
        size += (strlen(share[i]) + strlen(remark[i]) + 2) * sizeof(uint16_t);
    SHARE_INFO_1 *info = calloc(1, size);
    uint16_t *text = (uint16_t *)(info + n);
    for (i = 0; i < n; i++) {
        info[i].netname = text;
        text = to_utf16(share[i], text);
        info[i].type = type[i];
        info[i].remark = text;
        text = to_utf16(remark[i], text);
    }
    *buf = info;
    *entriesread = *totalentries = (int)n;
    return 0;
}

int NetApiBufferFree(void *buffer)
{
    free(buffer);
    return 0;
}
