/* Stand-in for wtsapi32.dll, this machine's Terminal Services API: the ANSI entries that
   src/EnumerateRDUsers/Program.vb declares. A session is a line "<id> <domain> <user>" of the
   table whose path is in WTS_SESSIONS, shared with stubs/AxMsRdpClient.vb. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef struct { unsigned int SessionId; char *pWinStationName; int State; } WTS_SESSION_INFOA;
typedef struct { unsigned int id; char domain[256], user[256]; } session;

enum { WTSActive = 0, WTSSessionId = 4, WTSUserName = 5, WTSDomainName = 7 };

/* Reads the table into a malloc'ed array and returns its count. */
static int load(session **out)
{
    FILE *f = fopen(getenv("WTS_SESSIONS"), "r");
    session s;
    int n = 0;
    *out = NULL;
    if (!f) return 0;
    while (fscanf(f, "%u %255s %255s", &s.id, s.domain, s.user) == 3) {
        *out = realloc(*out, (n + 1) * sizeof s);
        (*out)[n++] = s;
    }
    fclose(f);
    return n;
}

/* Index of the session with this id, or -1. */
static int find(const session *list, int n, unsigned int id)
{
    int i;
    for (i = 0; i < n; i++)
        if (list[i].id == id) return i;
    return -1;
}

void *WTSOpenServerA(const char *name) { return strdup(name ? name : ""); }

void WTSCloseServer(void *server) { free(server); }

void WTSFreeMemory(void *memory) { free(memory); }

/* One block: the array, then each entry's station name. */
int WTSEnumerateSessionsA(void *server, unsigned int reserved, unsigned int version,
                          WTS_SESSION_INFOA **info, unsigned int *count)
{
    session *list;
    int n = load(&list), i;
    char *names;
    *info = malloc(n * (sizeof **info + 20) + 1);
    names = (char *)(*info + n);
    for (i = 0; i < n; i++, names += 20) {
        sprintf(names, "RDP-Tcp#%u", list[i].id);
        (*info)[i].SessionId = list[i].id;
        (*info)[i].pWinStationName = names;
        (*info)[i].State = WTSActive;
    }
    *count = n;
    free(list);
    return 1;
}

int WTSQuerySessionInformationA(void *server, unsigned int id, int infoClass, char **buffer, unsigned int *bytes)
{
    session *list;
    int n = load(&list), i = find(list, n, id), found = i >= 0;
    if (found && infoClass == WTSSessionId) {
        *buffer = malloc(sizeof id);
        memcpy(*buffer, &id, sizeof id);
        *bytes = sizeof id;
    } else if (found && (infoClass == WTSUserName || infoClass == WTSDomainName)) {
        *buffer = strdup(infoClass == WTSUserName ? list[i].user : list[i].domain);
        *bytes = strlen(*buffer) + 1;
    } else {
        found = 0;
    }
    free(list);
    return found;
}

/* Removes the session's line; fails when there is no such session. */
int WTSLogoffSession(void *server, unsigned int id, int wait)
{
    session *list;
    int n = load(&list), i, found = find(list, n, id) >= 0;
    FILE *f;
    if (found && (f = fopen(getenv("WTS_SESSIONS"), "w"))) {
        for (i = 0; i < n; i++)
            if (list[i].id != id) fprintf(f, "%u %s %s\n", list[i].id, list[i].domain, list[i].user);
        fclose(f);
    }
    free(list);
    return found;
}
