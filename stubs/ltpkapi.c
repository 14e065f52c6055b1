/* Stand-in for LTPKAPI.DLL, the library of the USB security keys, and for the keys themselves.
 * The keys plugged in are read from LTPKAPI_KEYS at the first SKAPIInitialize, one word a key:
 * GUID:ADMINPASSWORD:READPASSWORD:WRITEPASSWORD. What is written to a key lasts for the process.
 * Build: gcc -shared -fPIC -o stubs/LTPKAPI.DLL stubs/ltpkapi.c */
#include <stdlib.h>
#include <stdio.h>
#include <string.h>

typedef struct { unsigned char guid[16]; int rdPasswd, wrPasswd; unsigned char encryptKey[16]; } ctrldat;
static struct key { ctrldat cd; char admin[64]; unsigned char data[64]; } keys[17];
static int nkeys = -1;

static struct key *find(const unsigned char *guid) {
    for (int i = 0; i < nkeys; i++)
        if (!memcmp(keys[i].cd.guid, guid, 16)) return &keys[i];
    return NULL;
}

short SKAPIInitialize(void) {
    if (nkeys < 0) {
        const char *env = getenv("LTPKAPI_KEYS");
        char *words = strdup(env ? env : "");
        nkeys = 0;
        for (char *w = strtok(words, " \t\n"); w && nkeys < 17; w = strtok(NULL, " \t\n")) {
            struct key *k = &keys[nkeys];
            unsigned int d1; unsigned short d2, d3; unsigned char *g = k->cd.guid;
            if (sscanf(w, "%8x-%4hx-%4hx-%2hhx%2hhx-%2hhx%2hhx%2hhx%2hhx%2hhx%2hhx:%63[^:]:%d:%d", &d1, &d2, &d3,
                       g + 8, g + 9, g + 10, g + 11, g + 12, g + 13, g + 14, g + 15,
                       k->admin, &k->cd.rdPasswd, &k->cd.wrPasswd) == 14) {
                memcpy(g, &d1, 4); memcpy(g + 4, &d2, 2); memcpy(g + 6, &d3, 2);
                nkeys++;
            }
        }
        free(words);
    }
    return nkeys > 0;
}

void SKAPIClose(void) {}

int SKAPIEnumDevices(int (*proc)(unsigned char *guid, int lParam), int lParam) {
    int i = 0;
    while (i < nkeys)
        if (!proc(keys[i++].cd.guid, lParam)) break;
    return i;
}

short SKAPIGetUserData(const unsigned char *guid, int readPwd, unsigned char *buffer) {
    struct key *k = find(guid);
    if (!k || readPwd != k->cd.rdPasswd) return 0;
    memcpy(buffer, k->data, 64);
    return 1;
}

short SKAPISetUserData(const unsigned char *guid, int writePwd, const unsigned char *buffer) {
    struct key *k = find(guid);
    if (!k || writePwd != k->cd.wrPasswd) return 0;
    memcpy(k->data, buffer, 64);
    return 1;
}

short SKAPISetControlData(const unsigned char *guid, const char *passwd, const ctrldat *pcd) {
    struct key *k = find(guid);
    if (!k || strcmp(passwd, k->admin)) return 0;
    k->cd = *pcd;
    return 1;
}

short SKAPIChangeAdminPassword(const unsigned char *guid, const char *oldPwd, const char *newPwd) {
    struct key *k = find(guid);
    if (!k || strcmp(oldPwd, k->admin)) return 0;
    snprintf(k->admin, sizeof k->admin, "%s", newPwd);
    return 1;
}
