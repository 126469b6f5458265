/* Stand-in for SAKeca.dll, the licence server's interface module: it always refuses.
   Whatever the request, it writes "RetCode=1;xyzRetCodexyzNNN<message>" over the start of the
   blob, within its existing characters, naming the requested Func. Not the real module. */
#include <stdio.h>
#include <string.h>

#define RET_REFUSED 1

long long MyEntryPoint(char *szEncryptedBlob)
{
    char szFunc[64] = "";
    char szMsg[128];
    char szReply[160];
    const char *pFunc;
    size_t nBlob, nFunc, nReply;

    if (szEncryptedBlob == NULL)
        return RET_REFUSED;
    pFunc = strstr(szEncryptedBlob, "Func=");
    if (pFunc != NULL) {
        pFunc += strlen("Func=");
        nFunc = strcspn(pFunc, ";");
        if (nFunc >= sizeof(szFunc))
            nFunc = sizeof(szFunc) - 1;
        memcpy(szFunc, pFunc, nFunc);
        szFunc[nFunc] = '\0';
    }
    snprintf(szMsg, sizeof(szMsg), "licence server refused %s", szFunc);
    snprintf(szReply, sizeof(szReply), "RetCode=%d;xyzRetCodexyz%03u%s", RET_REFUSED, (unsigned)strlen(szMsg), szMsg);

    nBlob = strlen(szEncryptedBlob);
    nReply = strlen(szReply);
    memcpy(szEncryptedBlob, szReply, nReply < nBlob ? nReply : nBlob);
    return RET_REFUSED;
}
