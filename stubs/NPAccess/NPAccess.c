/*
 * Stands in for NPAccess.dll, the scheduler's messaging client (a Windows DLL that can't be had
 * here): a small native replacement with the five entry points the library calls (NPConnect,
 * NPLogOn, NPSend, NPLogOff, NPClose), as declared by the DllImports in src/CLDLBBASE.vb. Mono
 * marshals those VB declarations (no CharSet) as char* strings in UTF-8, Integer as int, and
 * returns int; 0 means success. It really connects over TCP to host:port and writes one text line
 * per call: "LOGON <user> <password>" and "<trxCode> <params>" (for example "IMPORD #BATCH=123").
 * One connection per process, as the DLL's calls take no handle. Built with gcc by the test project
 * (tests/SytaVan.Tests) into libNPAccess.so beside the library, where Mono finds it for "NPAccess.dll".
 */
#include <netdb.h>
#include <stdio.h>
#include <string.h>
#include <sys/socket.h>
#include <unistd.h>

static int fdSocket = -1;

static int ScriviRiga(const char *szComando, const char *szArg1, const char *szArg2)
{
    char riga[4096];
    int n = snprintf(riga, sizeof riga, "%s%s%s%s%s\n", szComando, szArg1 ? " " : "", szArg1 ? szArg1 : "",
                     szArg2 ? " " : "", szArg2 ? szArg2 : "");
    if (fdSocket < 0 || n < 0 || n >= (int)sizeof riga) return 1;
    for (int fatti = 0; fatti < n;) {
        ssize_t k = send(fdSocket, riga + fatti, n - fatti, MSG_NOSIGNAL);
        if (k <= 0) return 1;
        fatti += (int)k;
    }
    return 0;
}

int NPConnect(const char *szHost, int lPort)
{
    struct addrinfo hints, *lista, *p;
    char porta[16];
    if (fdSocket >= 0) { close(fdSocket); fdSocket = -1; }
    if (szHost == NULL || lPort <= 0) return 1;
    memset(&hints, 0, sizeof hints);
    hints.ai_family = AF_UNSPEC;
    hints.ai_socktype = SOCK_STREAM;
    snprintf(porta, sizeof porta, "%d", lPort);
    if (getaddrinfo(szHost, porta, &hints, &lista) != 0) return 1;
    for (p = lista; p != NULL; p = p->ai_next) {
        fdSocket = socket(p->ai_family, p->ai_socktype, p->ai_protocol);
        if (fdSocket < 0) continue;
        if (connect(fdSocket, p->ai_addr, p->ai_addrlen) == 0) break;
        close(fdSocket);
        fdSocket = -1;
    }
    freeaddrinfo(lista);
    return fdSocket < 0 ? 1 : 0;
}

int NPLogOn(const char *strUser, const char *strPwd)
{
    return ScriviRiga("LOGON", strUser ? strUser : "", strPwd ? strPwd : "");
}

int NPSend(const char *trxCode, const char *params)
{
    return ScriviRiga(trxCode ? trxCode : "", params, NULL);
}

int NPLogOff(void)
{
    return fdSocket < 0 ? 1 : 0;
}

int NPClose(void)
{
    if (fdSocket < 0) return 1;
    close(fdSocket);
    fdSocket = -1;
    return 0;
}
