/* Stand-in for the netapi32.dll calls that IXRORIO.Controls makes (NetworkInfo), for Mono on
 * Linux. It answers from this machine: its DNS domain as the joined domain, and the machines that
 * it knows (itself, then the other names in /etc/hosts) as the server list. Buffers are freed by
 * NetApiBufferFree. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <netdb.h>
#include <sys/utsname.h>

#define NETSETUP_UNJOINED 1
#define NETSETUP_DOMAIN_NAME 3
#define MAX_SERVERS 64

typedef struct {
    uint32_t platform_id;
    uint16_t *name;
    uint32_t version_major;
    uint32_t version_minor;
    uint32_t type;
    uint16_t *comment;
} SERVER_INFO_101;

static uint16_t *put_wide(uint16_t *to, const char *from)
{
    while (*from)
        *to++ = (unsigned char)*from++;
    *to++ = 0;
    return to;
}

int32_t NetApiBufferFree(void *buffer)
{
    free(buffer);
    return 0;
}

int32_t NetGetJoinInformation(const uint16_t *server, uint16_t **name, int32_t *status)
{
    char host[256] = "", *domain = "";
    struct addrinfo hints = {0}, *ai = NULL;
    gethostname(host, sizeof host - 1);
    hints.ai_flags = AI_CANONNAME;
    if (getaddrinfo(host, NULL, &hints, &ai) == 0 && ai->ai_canonname && strchr(ai->ai_canonname, '.'))
        domain = strchr(ai->ai_canonname, '.') + 1;
    *status = *domain ? NETSETUP_DOMAIN_NAME : NETSETUP_UNJOINED;
    *name = malloc((strlen(domain) + 1) * sizeof(uint16_t));
    put_wide(*name, domain);
    if (ai)
        freeaddrinfo(ai);
    return 0;
}

static int known(char names[][256], int count, const char *name)
{
    for (int i = 0; i < count; i++)
        if (strcmp(names[i], name) == 0)
            return 1;
    return 0;
}

/* A hosts line is this host's when any of its names, or the part of one before its first dot, is
 * the host name. */
static int names_host(const char *line, const char *host)
{
    char copy[512], *word;
    size_t length = strlen(host);
    strcpy(copy, line);
    strtok(copy, " \t\r\n");
    while ((word = strtok(NULL, " \t\r\n")) && word[0] != '#')
        if (strncmp(word, host, length) == 0 && (word[length] == 0 || word[length] == '.'))
            return 1;
    return 0;
}

int32_t NetServerEnum(const uint16_t *server, int32_t level, void **buffer, int32_t prefmaxlen,
                      int32_t *read, int32_t *total, int32_t type, const uint16_t *domain,
                      int32_t *resume)
{
    static char names[MAX_SERVERS][256];
    char line[512], addr[256], name[256], comment[200];
    struct utsname u;
    int count = 0, major = 0, minor = 0;
    size_t size = 0;

    gethostname(names[count++], 255);
    FILE *hosts = fopen("/etc/hosts", "r");
    while (hosts && count < MAX_SERVERS && fgets(line, sizeof line, hosts)) {
        if (sscanf(line, "%255s %255s", addr, name) == 2 && addr[0] != '#' &&
            strncmp(addr, "127.", 4) != 0 && strcmp(addr, "::1") != 0 && !known(names, count, name) &&
            !names_host(line, names[0]))
            strcpy(names[count++], name);
    }
    if (hosts)
        fclose(hosts);

    uname(&u);
    sscanf(u.release, "%d.%d", &major, &minor);
    snprintf(comment, sizeof comment, "%s %s", u.sysname, u.release);
    size = count * sizeof(SERVER_INFO_101) + (strlen(comment) + 1) * sizeof(uint16_t);
    for (int i = 0; i < count; i++)
        size += (strlen(names[i]) + 1) * sizeof(uint16_t);

    SERVER_INFO_101 *info = malloc(size);
    uint16_t *text = (uint16_t *)(info + count), *shared = text;
    text = put_wide(text, comment);
    for (int i = 0; i < count; i++) {
        info[i].platform_id = 500;
        info[i].version_major = major;
        info[i].version_minor = minor;
        info[i].type = 0x3; /* workstation and server */
        info[i].comment = shared;
        info[i].name = text;
        text = put_wide(text, names[i]);
    }
    *buffer = info;
    *read = *total = count;
    return 0;
}
