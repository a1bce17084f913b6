/* Stand-in for winscard.dll (PC/SC), loaded by Mono in its place as libwinscard.so.
 * Not a real reader: the readers and their cards come from the text file named by the
 * environment variable WINSCARD_LECTORES, read again at each call, one reader a line:
 *   name[;ATR hex;EF_ICC content hex;protocols such as "T0 T1"]
 * The card answers SELECT of EF_ICC (FID 0002) and READ BINARY from it with the data and 9000,
 * 6A82 for a file it lacks and 6D00 for any other command.
 * Only the functions that clReader calls, with Windows' types: DWORD 32 bits, handles pointer-sized. */
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef int32_t LONG;
typedef uint32_t DWORD;
typedef uintptr_t SCARDCONTEXT, SCARDHANDLE;
typedef struct { DWORD dwProtocol, cbPciLength; } SCARD_IO_REQUEST;

#define SCARD_S_SUCCESS 0
#define SCARD_E_INVALID_HANDLE ((LONG)0x80100003)
#define SCARD_E_NO_MEMORY ((LONG)0x80100006)
#define SCARD_E_INSUFFICIENT_BUFFER ((LONG)0x80100008)
#define SCARD_E_UNKNOWN_READER ((LONG)0x80100009)
#define SCARD_E_NO_SMARTCARD ((LONG)0x8010000C)
#define SCARD_E_PROTO_MISMATCH ((LONG)0x8010000F)
#define SCARD_E_NO_READERS_AVAILABLE ((LONG)0x8010002E)
#define SCARD_W_REMOVED_CARD ((LONG)0x80100069)
#define SCARD_SPECIFIC 6
#define MAX_LECTORES 16
#define MAX_HANDLES 64

typedef struct {
    char nombre[128];
    int tarjeta;                 /* 1 if a card sits in the reader */
    unsigned char atr[36], icc[64];
    DWORD atrLen, iccLen, protocolos;  /* protocolos: 1 = T0, 2 = T1 */
} Lector;

typedef struct {
    int usado, seleccionado;
    char nombre[128];
    unsigned char icc[64];
    DWORD iccLen, protocolo;
} Handle;

static Lector lectores[MAX_LECTORES];
static int numLectores;
static Handle handles[MAX_HANDLES];
static pthread_mutex_t mutex = PTHREAD_MUTEX_INITIALIZER;

static DWORD hexABytes(const char *hex, unsigned char *bytes, DWORD max) {
    DWORD n = 0;
    unsigned int b;
    while (n < max && sscanf(hex + 2 * n, "%2x", &b) == 1) bytes[n++] = (unsigned char)b;
    return n;
}

static void leerLectores(void) {
    const char *ruta = getenv("WINSCARD_LECTORES");
    FILE *f = ruta ? fopen(ruta, "r") : NULL;
    char linea[512];
    numLectores = 0;
    if (!f) return;
    while (numLectores < MAX_LECTORES && fgets(linea, sizeof linea, f)) {
        Lector *l = &lectores[numLectores];
        char *campos[4] = {linea, NULL, NULL, NULL};
        linea[strcspn(linea, "\r\n")] = 0;
        if (!linea[0]) continue;
        for (int i = 1; i < 4 && campos[i - 1] && (campos[i] = strchr(campos[i - 1], ';')); i++) *campos[i]++ = 0;
        memset(l, 0, sizeof *l);
        snprintf(l->nombre, sizeof l->nombre, "%s", campos[0]);
        if (campos[3]) {
            l->tarjeta = 1;
            l->atrLen = hexABytes(campos[1], l->atr, sizeof l->atr);
            l->iccLen = hexABytes(campos[2], l->icc, sizeof l->icc);
            l->protocolos = (strstr(campos[3], "T0") ? 1 : 0) | (strstr(campos[3], "T1") ? 2 : 0);
        }
        numLectores++;
    }
    fclose(f);
}

static Lector *buscarLector(const char *nombre) {
    for (int i = 0; i < numLectores; i++)
        if (strcmp(lectores[i].nombre, nombre) == 0) return &lectores[i];
    return NULL;
}

/* The handle's card, or NULL when it has been taken out of its reader */
static Lector *tarjetaDeHandle(Handle *h) {
    leerLectores();
    Lector *l = buscarLector(h->nombre);
    if (!l || !l->tarjeta || l->iccLen != h->iccLen || memcmp(l->icc, h->icc, h->iccLen) != 0) return NULL;
    return l;
}

static Handle *buscarHandle(SCARDHANDLE hCard) {
    if (hCard < 1 || hCard > MAX_HANDLES || !handles[hCard - 1].usado) return NULL;
    return &handles[hCard - 1];
}

LONG SCardEstablishContext(DWORD dwScope, const void *r1, const void *r2, SCARDCONTEXT *phContext) {
    *phContext = 1;
    return SCARD_S_SUCCESS;
}

LONG SCardListReadersA(SCARDCONTEXT hContext, const char *mszGroups, char *mszReaders, DWORD *pcchReaders) {
    pthread_mutex_lock(&mutex);
    leerLectores();
    DWORD total = 1;
    for (int i = 0; i < numLectores; i++) total += strlen(lectores[i].nombre) + 1;
    LONG r = SCARD_S_SUCCESS;
    if (numLectores == 0) r = SCARD_E_NO_READERS_AVAILABLE;
    else if (mszReaders && *pcchReaders < total) r = SCARD_E_INSUFFICIENT_BUFFER;
    else if (mszReaders) {
        char *p = mszReaders;
        for (int i = 0; i < numLectores; i++) p += sprintf(p, "%s", lectores[i].nombre) + 1;
        *p = 0;
    }
    *pcchReaders = total;
    pthread_mutex_unlock(&mutex);
    return r;
}

LONG SCardConnectA(SCARDCONTEXT hContext, const char *szReader, DWORD dwShareMode, DWORD dwPreferredProtocols,
                   SCARDHANDLE *phCard, DWORD *pdwActiveProtocol) {
    pthread_mutex_lock(&mutex);
    leerLectores();
    Lector *l = buscarLector(szReader);
    LONG r = SCARD_S_SUCCESS;
    DWORD comunes = l ? l->protocolos & dwPreferredProtocols : 0;
    int libre = 0;
    while (libre < MAX_HANDLES && handles[libre].usado) libre++;
    if (!l) r = SCARD_E_UNKNOWN_READER;
    else if (!l->tarjeta) r = SCARD_E_NO_SMARTCARD;
    else if (!comunes) r = SCARD_E_PROTO_MISMATCH;
    else if (libre == MAX_HANDLES) r = SCARD_E_NO_MEMORY;
    else {
        Handle *h = &handles[libre];
        memset(h, 0, sizeof *h);
        h->usado = 1;
        snprintf(h->nombre, sizeof h->nombre, "%s", l->nombre);
        memcpy(h->icc, l->icc, l->iccLen);
        h->iccLen = l->iccLen;
        h->protocolo = (comunes & 2) ? 2 : 1;
        *phCard = libre + 1;
        *pdwActiveProtocol = h->protocolo;
    }
    pthread_mutex_unlock(&mutex);
    return r;
}

LONG SCardDisconnect(SCARDHANDLE hCard, DWORD dwDisposition) {
    pthread_mutex_lock(&mutex);
    Handle *h = buscarHandle(hCard);
    if (h) h->usado = 0;
    pthread_mutex_unlock(&mutex);
    return h ? SCARD_S_SUCCESS : SCARD_E_INVALID_HANDLE;
}

LONG SCardStatusA(SCARDHANDLE hCard, char *szReaderName, DWORD *pcchReaderLen, DWORD *pdwState, DWORD *pdwProtocol,
                  unsigned char *pbAtr, DWORD *pcbAtrLen) {
    pthread_mutex_lock(&mutex);
    Handle *h = buscarHandle(hCard);
    Lector *l = h ? tarjetaDeHandle(h) : NULL;
    LONG r = SCARD_S_SUCCESS;
    if (!h) r = SCARD_E_INVALID_HANDLE;
    else if (!l) r = SCARD_W_REMOVED_CARD;
    else if (pbAtr && *pcbAtrLen < l->atrLen) r = SCARD_E_INSUFFICIENT_BUFFER;
    else {
        if (pbAtr) memcpy(pbAtr, l->atr, l->atrLen);
        *pcchReaderLen = strlen(l->nombre) + 1;
        *pcbAtrLen = l->atrLen;
        *pdwState = SCARD_SPECIFIC;
        *pdwProtocol = h->protocolo;
    }
    pthread_mutex_unlock(&mutex);
    return r;
}

/* The card's answer to one command APDU; returns its length */
static DWORD responder(Handle *h, const unsigned char *apdu, DWORD len, unsigned char *resp) {
    DWORD n = 0;
    if (len >= 7 && apdu[1] == 0xA4) {
        h->seleccionado = apdu[4] == 2 && apdu[5] == 0x00 && apdu[6] == 0x02;
        if (!h->seleccionado) { resp[0] = 0x6A; resp[1] = 0x82; return 2; }
    } else if (len >= 5 && apdu[1] == 0xB0) {
        DWORD offset = (apdu[2] << 8) | apdu[3], le = apdu[4] ? apdu[4] : 256;
        if (!h->seleccionado) { resp[0] = 0x6A; resp[1] = 0x82; return 2; }
        if (offset > h->iccLen) { resp[0] = 0x6B; resp[1] = 0x00; return 2; }
        n = h->iccLen - offset < le ? h->iccLen - offset : le;
        memcpy(resp, h->icc + offset, n);
    } else {
        resp[0] = 0x6D; resp[1] = 0x00; return 2;
    }
    resp[n] = 0x90; resp[n + 1] = 0x00;
    return n + 2;
}

LONG SCardTransmit(SCARDHANDLE hCard, const SCARD_IO_REQUEST *pioSendPci, const unsigned char *pbSendBuffer,
                   DWORD cbSendLength, SCARD_IO_REQUEST *pioRecvPci, unsigned char *pbRecvBuffer, DWORD *pcbRecvLength) {
    unsigned char resp[260];
    pthread_mutex_lock(&mutex);
    Handle *h = buscarHandle(hCard);
    LONG r = SCARD_S_SUCCESS;
    if (!h) r = SCARD_E_INVALID_HANDLE;
    else if (!tarjetaDeHandle(h)) r = SCARD_W_REMOVED_CARD;
    else if (pioSendPci->dwProtocol != h->protocolo) r = SCARD_E_PROTO_MISMATCH;
    else {
        DWORD n = responder(h, pbSendBuffer, cbSendLength, resp);
        if (*pcbRecvLength < n) r = SCARD_E_INSUFFICIENT_BUFFER;
        else memcpy(pbRecvBuffer, resp, n);
        *pcbRecvLength = n;
    }
    pthread_mutex_unlock(&mutex);
    return r;
}
