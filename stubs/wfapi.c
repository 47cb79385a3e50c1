/* Stand-in for Citrix's wfapi.dll (WFAPI), which cannot be had here: only the one function
   that CitrixCheck.vb declares. It answers a query for the current session's id with this
   process's session id (getsid) and fails for anything else.
   Build: gcc -shared -fPIC -o stubs/libwfapi.so stubs/wfapi.c */
#include <unistd.h>

#define WF_CURRENT_SESSION (-1)
#define WFSessionId 4

int WFQuerySessionInformationA(int hServer, int SessionId, int WFInfoClass,
                               int *ppBuffer, int *pBytesReturned)
{
    if (SessionId != WF_CURRENT_SESSION || WFInfoClass != WFSessionId)
        return 0;
    *ppBuffer = (int)getsid(0);
    *pBytesReturned = sizeof(int);
    return 1;
}
