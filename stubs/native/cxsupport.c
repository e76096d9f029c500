/* Stand-in for the hardware-inventory library CXSUPPORT.DLL (stubs/): SetPath, Execute and
   ReadBuffer as SyncDb.EnvInfo calls them. Execute gathers this machine's information (or its id,
   for command 2001, SelectInfoID) into a buffer and returns its length; ReadBuffer copies it out.
   The id is /etc/machine-id. */
#include <stdio.h>
#include <string.h>
#include <unistd.h>

static char buffer[4096];
static char path[1024];

static void machine_id(char *out, size_t size)
{
    FILE *f = fopen("/etc/machine-id", "r");
    out[0] = 0;
    if (f) {
        if (fgets(out, (int)size, f) == NULL) out[0] = 0;
        fclose(f);
    }
    out[strcspn(out, "\r\n")] = 0;
}

void SetPath(const char *p)
{
    snprintf(path, sizeof path, "%s", p ? p : "");
}

int Execute(int cmd)
{
    char id[256], host[256];
    if (cmd == 1000 || cmd == 1001) return 0; /* raw / XML mode: one format only here */
    machine_id(id, sizeof id);
    if (cmd == 2001) {
        snprintf(buffer, sizeof buffer, "%s", id);
    } else {
        if (gethostname(host, sizeof host) != 0) host[0] = 0;
        snprintf(buffer, sizeof buffer, "MachineID=%s\r\nHostName=%s\r\nPath=%s\r\n", id, host, path);
    }
    return (int)strlen(buffer);
}

int ReadBuffer(char *out, int len)
{
    int n = (int)strlen(buffer);
    if (n > len) n = len;
    memcpy(out, buffer, (size_t)n);
    return n;
}
