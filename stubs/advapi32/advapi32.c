/* Stand-in for the Windows CryptoAPI functions of Advapi32.dll used by
 * src/Protection/Crypto.vb, built for running under Mono on Linux.
 *
 * Behaves like the Microsoft Base Cryptographic Provider v1.0:
 *   CALG_MD5 hash of the passphrase bytes;
 *   CryptDeriveKey(CALG_RC2): 40-bit key = first 5 bytes of the hash plus
 *   11 zero salt bytes (16-byte key), effective key bits 40;
 *   RC2 in CBC mode, zero IV, PKCS#5 padding (8-byte blocks) on Final.
 * MD5 and RC2 come from OpenSSL's libcrypto.
 *
 * Build (from the repository root):
 *   gcc -shared -fPIC -O2 -Wno-deprecated-declarations \
 *       -o stubs/advapi32/libAdvapi32.so stubs/advapi32/advapi32.c -lcrypto
 * Mono finds libAdvapi32.so for "Advapi32.dll" when stubs/advapi32 is on
 * LD_LIBRARY_PATH. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <openssl/md5.h>
#include <openssl/rc2.h>

typedef int BOOL;
typedef uint32_t DWORD;
typedef uintptr_t HANDLE_T; /* HCRYPTPROV, HCRYPTHASH, HCRYPTKEY */

#define CALG_MD5 0x8003u
#define CALG_RC2 0x6602u
#define PROV_RSA_FULL 1u
#define MS_DEF_PROV "Microsoft Base Cryptographic Provider v1.0"
#define BLK 8

typedef struct { int magic; } Prov;
typedef struct { MD5_CTX ctx; int done; unsigned char md[MD5_DIGEST_LENGTH]; } Hash;
typedef struct { RC2_KEY rc2; unsigned char iv[BLK]; } Key;

BOOL CryptAcquireContext(HANDLE_T *phProv, const char *container,
                         const char *provider, DWORD provType, DWORD flags)
{
    (void)container; (void)flags;
    if (!phProv || provType != PROV_RSA_FULL ||
        (provider && strcmp(provider, MS_DEF_PROV) != 0)) return 0;
    Prov *p = malloc(sizeof *p);
    if (!p) return 0;
    p->magic = 1;
    *phProv = (HANDLE_T)p;
    return 1;
}

BOOL CryptReleaseContext(HANDLE_T hProv, DWORD flags)
{
    (void)flags;
    if (!hProv) return 0;
    free((Prov *)hProv);
    return 1;
}

BOOL CryptCreateHash(HANDLE_T hProv, DWORD algid, HANDLE_T hKey, DWORD flags,
                     HANDLE_T *phHash)
{
    (void)hKey; (void)flags;
    if (!hProv || !phHash || algid != CALG_MD5) return 0;
    Hash *h = calloc(1, sizeof *h);
    if (!h) return 0;
    MD5_Init(&h->ctx);
    *phHash = (HANDLE_T)h;
    return 1;
}

BOOL CryptHashData(HANDLE_T hHash, const unsigned char *data, DWORD len, DWORD flags)
{
    Hash *h = (Hash *)hHash;
    (void)flags;
    if (!h || h->done || (len && !data)) return 0;
    MD5_Update(&h->ctx, data, len);
    return 1;
}

BOOL CryptDestroyHash(HANDLE_T hHash)
{
    if (!hHash) return 0;
    free((Hash *)hHash);
    return 1;
}

BOOL CryptDeriveKey(HANDLE_T hProv, DWORD algid, HANDLE_T hBaseData, DWORD flags,
                    HANDLE_T *phKey)
{
    Hash *h = (Hash *)hBaseData;
    DWORD bits = flags >> 16; /* key length in the upper 16 bits, 0 = default */
    unsigned char kb[16] = {0};
    if (!hProv || !h || !phKey || algid != CALG_RC2 || (bits && bits != 40)) return 0;
    if (!h->done) { MD5_Final(h->md, &h->ctx); h->done = 1; }
    Key *k = calloc(1, sizeof *k);
    if (!k) return 0;
    memcpy(kb, h->md, 5);           /* 5 key bytes + 11 zero salt bytes */
    RC2_set_key(&k->rc2, sizeof kb, kb, 40);
    *phKey = (HANDLE_T)k;
    return 1;
}

BOOL CryptDestroyKey(HANDLE_T hKey)
{
    if (!hKey) return 0;
    free((Key *)hKey);
    return 1;
}

BOOL CryptEncrypt(HANDLE_T hKey, HANDLE_T hHash, BOOL final, DWORD flags,
                  unsigned char *data, DWORD *pLen, DWORD bufLen)
{
    Key *k = (Key *)hKey;
    (void)hHash; (void)flags;
    if (!k || !pLen) return 0;
    DWORD len = *pLen, out = final ? (len / BLK + 1) * BLK : len;
    if (!final && len % BLK) return 0;
    *pLen = out;
    if (!data) return 1;              /* length query */
    if (bufLen < out) return 0;       /* ERROR_MORE_DATA */
    memset(data + len, (int)(out - len), out - len);
    RC2_cbc_encrypt(data, data, out, &k->rc2, k->iv, RC2_ENCRYPT);
    if (final) memset(k->iv, 0, BLK);
    return 1;
}

BOOL CryptDecrypt(HANDLE_T hKey, HANDLE_T hHash, BOOL final, DWORD flags,
                  unsigned char *data, DWORD *pLen)
{
    Key *k = (Key *)hKey;
    (void)hHash; (void)flags;
    if (!k || !pLen || (*pLen && !data)) return 0;
    DWORD len = *pLen;
    if (len % BLK || (final && len == 0)) return 0;   /* NTE_BAD_LEN */
    RC2_cbc_encrypt(data, data, len, &k->rc2, k->iv, RC2_DECRYPT);
    if (!final) return 1;
    memset(k->iv, 0, BLK);
    unsigned pad = data[len - 1];
    if (pad < 1 || pad > BLK) return 0;               /* NTE_BAD_DATA */
    for (unsigned i = 1; i <= pad; i++)
        if (data[len - i] != pad) return 0;
    *pLen = len - pad;
    return 1;
}
