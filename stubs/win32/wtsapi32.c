/* Stand-in for the wtsapi32.dll calls that IXRORIO.Controls makes (TerminalServices), for Mono on
 * Linux. The sessions are this machine's logins as utmp records them, else the current user's own
 * session. Buffers are freed by WTSFreeMemory. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <pwd.h>
#include <utmpx.h>

#define MAX_SESSIONS 64

typedef struct {
    uint32_t session_id;
    char *station;
    int32_t state;
} WTS_SESSION_INFOA;

typedef struct {
    char user[64];
    char station[64];
    uint8_t address[4];
} SESSION;

static int load_sessions(SESSION *s)
{
    int count = 0;
    struct utmpx *u;
    setutxent();
    while (count < MAX_SESSIONS && (u = getutxent()) != NULL) {
        if (u->ut_type != USER_PROCESS)
            continue;
        memset(&s[count], 0, sizeof *s);
        snprintf(s[count].user, sizeof s->user, "%.*s", (int)sizeof u->ut_user, u->ut_user);
        snprintf(s[count].station, sizeof s->station, "%.*s", (int)sizeof u->ut_line, u->ut_line);
        memcpy(s[count].address, u->ut_addr_v6, 4);
        count++;
    }
    endutxent();
    if (count == 0) {
        struct passwd *pw = getpwuid(getuid());
        memset(s, 0, sizeof *s);
        strncpy(s->user, pw ? pw->pw_name : "", sizeof s->user - 1);
        strcpy(s->station, "console");
        count = 1;
    }
    return count;
}

void WTSFreeMemory(void *memory)
{
    free(memory);
}

int32_t WTSEnumerateSessionsA(intptr_t server, int32_t reserved, int32_t version,
                              WTS_SESSION_INFOA **info, int32_t *count)
{
    SESSION s[MAX_SESSIONS];
    int n = load_sessions(s);
    size_t size = n * sizeof(WTS_SESSION_INFOA);
    for (int i = 0; i < n; i++)
        size += strlen(s[i].station) + 1;
    WTS_SESSION_INFOA *out = malloc(size);
    char *text = (char *)(out + n);
    for (int i = 0; i < n; i++) {
        out[i].session_id = i + 1;
        out[i].state = 0; /* WTSActive */
        out[i].station = strcpy(text, s[i].station);
        text += strlen(text) + 1;
    }
    *info = out;
    *count = n;
    return 1;
}

int32_t WTSQuerySessionInformationA(intptr_t server, int32_t id, int32_t infoClass, char **buffer,
                                    uint32_t *bytes)
{
    SESSION s[MAX_SESSIONS];
    char host[256] = "";
    const char *text;
    int n = load_sessions(s);
    if (id < 1 || id > n)
        return 0;
    SESSION *session = &s[id - 1];
    switch (infoClass) {
    case 14: { /* WTSClientAddress: AF_INET, with the IPv4 address in bytes 2 to 5 */
        uint8_t *address = calloc(1, 24);
        address[0] = 2;
        memcpy(address + 6, session->address, 4);
        *buffer = (char *)address;
        *bytes = 24;
        return 1;
    }
    case 5: text = session->user; break;    /* WTSUserName */
    case 6: text = session->station; break; /* WTSWinStationName */
    case 7:                                 /* WTSDomainName */
        gethostname(host, sizeof host - 1);
        text = host;
        break;
    case 0: case 1: case 11: text = ""; break; /* initial program, application, client directory */
    default: return 0;
    }
    *buffer = strdup(text);
    *bytes = strlen(text) + 1;
    return 1;
}
