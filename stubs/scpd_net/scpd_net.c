/* Stand-in for the device vendor's native scpd_net.dll (SCP panel configuration SDK), loaded by Mono as
   libscpd_net.so for the DllImport "scpd_net.dll" of 004_DorveviaScpdNetWrapper (SCPDLL).
   It talks to no panel: scpCfgCmnd accepts every command and records its CFG_CMND buffer, appending the
   bytes to the file named by the environment variable SCPD_NET_RECORD (if set). */
#include <stdio.h>
#include <stdlib.h>

#define CFG_CMND_SIZE 1052

int GetCfgCmndSize(void)
{
    return CFG_CMND_SIZE;
}

int scpCfgCmnd(const void *cfgCmnd)
{
    const char *path = getenv("SCPD_NET_RECORD");
    FILE *f;
    if (cfgCmnd == NULL)
        return 0;
    if (path != NULL && (f = fopen(path, "ab")) != NULL) {
        fwrite(cfgCmnd, 1, CFG_CMND_SIZE, f);
        fclose(f);
    }
    return 1;
}
