/* Stand-in for Windows' user32.dll (stubs/): only RegisterWindowMessageA, which frmMain calls.
   Gives one id per string, in the registered-message range &HC000 to &HFFFF, like Windows does. */
#include <string.h>
#include <stdlib.h>

static char *names[0x4000];
static int count;

int RegisterWindowMessageA(const char *name)
{
    int i;
    if (name == NULL) return 0;
    for (i = 0; i < count; i++)
        if (strcmp(names[i], name) == 0) return 0xC000 + i;
    if (count == 0x4000) return 0;
    names[count] = strdup(name);
    return 0xC000 + count++;
}
