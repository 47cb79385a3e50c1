/* Stand-in for Citrix's wfapi.dll (WFAPI), which cannot be had here: only the two functions
   that CitrixCheck.vb declares. A query for the current session's id answers with a buffer
   it allocates, holding this process's session id (getsid); anything else fails.
   WFFreeMemory frees that buffer.
   Build: gcc -shared -fPIC -o stubs/libwfapi.so stubs/wfapi.c */
#include <stdlib.h>
#include <unistd.h>

#define WF_CURRENT_SESSION (-1)
#define WFSessionId 4

int WFQuerySessionInformationA(int hServer, int SessionId, int WFInfoClass,
                               void **ppBuffer, int *pBytesReturned)
{
    int *id;
    if (SessionId != WF_CURRENT_SESSION || WFInfoClass != WFSessionId || !(id = malloc(sizeof(int))))
        return 0;
    *id = (int)getsid(0);
    *ppBuffer = id;
    *pBytesReturned = sizeof(int);
    return 1;
}

void WFFreeMemory(void *pMemory)
{
    free(pMemory);
}
