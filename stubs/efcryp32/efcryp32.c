/*
 * Stand-in for efcryp32, the native Windows library through which 001 (EFASTPrint2008) and
 * 002 (EFASTPrint2005) encrypt a DOL batch file for modem transmission
 * (Declare Function EFAST_EncryptDOL / EFAST_DecryptDOL Lib "efcryp32", ANSI strings,
 * 32-bit result). Written from its callers; built by efcryp32.targets into libefcryp32.so,
 * which Mono finds beside the calling assembly.
 *
 * EFAST_EncryptDOL(key, plainPath, cipherPath, dolFile) reads plainPath + dolFile and the
 * attachment files the callers put beside it (FilingName.NNN, NNN three hex digits), encrypts
 * each with the key and writes it under the same name in cipherPath. EFAST_DecryptDOL(key,
 * cipherPath, plainPath, dolFile) reverses it. Each encrypted file is text: the 40-character
 * CRYPT record that ReadfromFile looks for (positions 1-13 "0040****CRYPT", 14-22 the
 * algorithm "AES256GCM", 23-38 the salt in hex, 39 a blank, 40 "#"), then the base64 of
 * nonce (12 bytes) | cipher text | GCM tag (16 bytes), on one line.
 * The cipher is AES-256-GCM from OpenSSL's libcrypto with the record as associated data; its
 * key is PBKDF2-HMAC-SHA256 of the key string with the record's salt.
 * A valid key is the filer's EncryptionKey as any string that is not empty or blanks only
 * (such a key is no key given; the callers' messages ask for one to be provided); it is used
 * as given. The plain DOL must begin with its 0064****TRANS record.
 * Results are the callers' giCRYPTO_* codes.
 */
#include <ctype.h>
#include <dirent.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <openssl/evp.h>
#include <openssl/rand.h>

#define giCRYPTO_SUCCESS 0
#define giCRYPTO_UNKNOWN_FAILURE 1
#define giCRYPTO_INVALID_KEY 2
#define giCRYPTO_INVALID_DOL_FILE 3
#define giCRYPTO_DOL_OPEN_FAILURE 4
#define giCRYPTO_DOL_CREATE_FAILURE 5
#define giCRYPTO_ATTACHMENT_OPEN_FAILURE 6
#define giCRYPTO_ATTACHMENT_CREATE_FAILURE 7
#define giCRYPTO_INVALID_ATTACHMENT 8
#define giCRYPTO_UNSUPPORTED_CRYPTO_ALGORITHM 9

#define REC_LEN 40
#define REC_MARK "0040****CRYPT"
#define ALGORITHM "AES256GCM"
#define SALT_LEN 8
#define NONCE_LEN 12
#define TAG_LEN 16
#define KDF_ROUNDS 100000
#define MAX_ATTACHMENTS 4096

/* Outcomes of the file-level steps, mapped to DOL or attachment codes by the caller. */
enum { OK, OPEN_FAIL, CREATE_FAIL, BAD_FORMAT, BAD_ALGORITHM, AUTH_FAIL, FAILURE };

typedef struct { unsigned char *data; size_t len; } buf_t;

/* A Windows path from the callers ("out\Temp\") joined to a file name, with '/' separators. */
static char *join_path(const char *dir, const char *name)
{
    size_t dl = strlen(dir), nl = strlen(name);
    char *p = malloc(dl + nl + 2), *c;
    if (!p) return NULL;
    memcpy(p, dir, dl);
    if (dl > 0 && dir[dl - 1] != '/' && dir[dl - 1] != '\\') p[dl++] = '/';
    memcpy(p + dl, name, nl + 1);
    for (c = p; *c; c++) if (*c == '\\') *c = '/';
    return p;
}

static int read_file(const char *path, buf_t *out)
{
    FILE *f = fopen(path, "rb");
    long n;
    if (!f) return OPEN_FAIL;
    if (fseek(f, 0, SEEK_END) != 0 || (n = ftell(f)) < 0 || fseek(f, 0, SEEK_SET) != 0) { fclose(f); return OPEN_FAIL; }
    out->len = (size_t)n;
    out->data = malloc(out->len + 1);
    if (!out->data) { fclose(f); return FAILURE; }
    if (fread(out->data, 1, out->len, f) != out->len) { fclose(f); free(out->data); out->data = NULL; return OPEN_FAIL; }
    out->data[out->len] = 0;
    fclose(f);
    return OK;
}

static int write_file(const char *path, const unsigned char *data, size_t len)
{
    FILE *f = fopen(path, "wb");
    if (!f) return CREATE_FAIL;
    if (fwrite(data, 1, len, f) != len) { fclose(f); remove(path); return CREATE_FAIL; }
    if (fclose(f) != 0) { remove(path); return CREATE_FAIL; }
    return OK;
}

static int derive_key(const char *key, const unsigned char *salt, unsigned char *aes_key)
{
    return PKCS5_PBKDF2_HMAC(key, (int)strlen(key), salt, SALT_LEN, KDF_ROUNDS, EVP_sha256(), 32, aes_key) == 1;
}

/* AES-256-GCM over in; out gets the ciphertext (or plain text) and, encrypting, the tag. */
static int gcm(int encrypt, const unsigned char *aes_key, const unsigned char *nonce,
               const unsigned char *aad, const unsigned char *in, size_t len,
               unsigned char *out, unsigned char *tag)
{
    EVP_CIPHER_CTX *ctx = EVP_CIPHER_CTX_new();
    int n, rc = FAILURE;
    size_t done = 0;
    if (!ctx) return FAILURE;
    if (EVP_CipherInit_ex(ctx, EVP_aes_256_gcm(), NULL, NULL, NULL, encrypt) != 1 ||
        EVP_CIPHER_CTX_ctrl(ctx, EVP_CTRL_GCM_SET_IVLEN, NONCE_LEN, NULL) != 1 ||
        EVP_CipherInit_ex(ctx, NULL, NULL, aes_key, nonce, encrypt) != 1 ||
        EVP_CipherUpdate(ctx, NULL, &n, aad, REC_LEN) != 1) goto end;
    while (done < len) {
        int chunk = len - done > (1 << 30) ? (1 << 30) : (int)(len - done);
        if (EVP_CipherUpdate(ctx, out + done, &n, in + done, chunk) != 1) goto end;
        done += (size_t)n;
    }
    if (!encrypt && EVP_CIPHER_CTX_ctrl(ctx, EVP_CTRL_GCM_SET_TAG, TAG_LEN, tag) != 1) goto end;
    if (EVP_CipherFinal_ex(ctx, out + done, &n) != 1) { rc = encrypt ? FAILURE : AUTH_FAIL; goto end; }
    if (encrypt && EVP_CIPHER_CTX_ctrl(ctx, EVP_CTRL_GCM_GET_TAG, TAG_LEN, tag) != 1) goto end;
    rc = OK;
end:
    EVP_CIPHER_CTX_free(ctx);
    return rc;
}

/* Plain bytes -> CRYPT record + base64(nonce | cipher text | tag). */
static int encrypt_buf(const char *key, const buf_t *plain, buf_t *out)
{
    unsigned char salt[SALT_LEN], nonce[NONCE_LEN], aes_key[32], *blob;
    char record[REC_LEN + 1];
    size_t blob_len = NONCE_LEN + plain->len + TAG_LEN;
    int i, rc;

    if (RAND_bytes(salt, SALT_LEN) != 1 || RAND_bytes(nonce, NONCE_LEN) != 1) return FAILURE;
    strcpy(record, REC_MARK ALGORITHM);
    for (i = 0; i < SALT_LEN; i++) sprintf(record + 22 + 2 * i, "%02X", salt[i]);
    strcpy(record + 38, " #");
    if (!derive_key(key, salt, aes_key)) return FAILURE;

    blob = malloc(blob_len);
    if (!blob) return FAILURE;
    memcpy(blob, nonce, NONCE_LEN);
    rc = gcm(1, aes_key, nonce, (unsigned char *)record, plain->data, plain->len,
             blob + NONCE_LEN, blob + NONCE_LEN + plain->len);
    OPENSSL_cleanse(aes_key, sizeof aes_key);
    if (rc == OK) {
        out->data = malloc(REC_LEN + 4 * ((blob_len + 2) / 3) + 1);
        if (!out->data) rc = FAILURE;
        else {
            memcpy(out->data, record, REC_LEN);
            out->len = REC_LEN + (size_t)EVP_EncodeBlock(out->data + REC_LEN, blob, (int)blob_len);
        }
    }
    free(blob);
    return rc;
}

/* CRYPT record + base64 -> plain bytes; AUTH_FAIL when the key (or the file) is wrong. */
static int decrypt_buf(const char *key, const buf_t *in, buf_t *plain)
{
    unsigned char salt[SALT_LEN], aes_key[32], *blob;
    const unsigned char *b64 = in->data + REC_LEN;
    size_t b64_len, blob_len;
    int i, n, rc;

    if (in->len < REC_LEN || memcmp(in->data, REC_MARK, strlen(REC_MARK)) != 0 || in->data[REC_LEN - 1] != '#')
        return BAD_FORMAT;
    if (memcmp(in->data + strlen(REC_MARK), ALGORITHM, strlen(ALGORITHM)) != 0) return BAD_ALGORITHM;
    for (i = 0; i < SALT_LEN; i++) {
        unsigned int v;
        if (!isxdigit(in->data[22 + 2 * i]) || !isxdigit(in->data[23 + 2 * i]) ||
            sscanf((const char *)in->data + 22 + 2 * i, "%2x", &v) != 1) return BAD_FORMAT;
        salt[i] = (unsigned char)v;
    }
    b64_len = in->len - REC_LEN;
    while (b64_len > 0 && isspace(b64[b64_len - 1])) b64_len--;
    if (b64_len % 4 != 0 || b64_len > 0x7fffffff) return BAD_FORMAT;
    blob = malloc(b64_len / 4 * 3 + 1);
    if (!blob) return FAILURE;
    n = EVP_DecodeBlock(blob, b64, (int)b64_len);
    if (n < 0) { free(blob); return BAD_FORMAT; }
    blob_len = (size_t)n;
    if (b64_len > 0 && b64[b64_len - 1] == '=') blob_len--;
    if (b64_len > 1 && b64[b64_len - 2] == '=') blob_len--;
    if (blob_len < NONCE_LEN + TAG_LEN) { free(blob); return BAD_FORMAT; }

    plain->len = blob_len - NONCE_LEN - TAG_LEN;
    plain->data = malloc(plain->len + 1);
    if (!plain->data) { free(blob); return FAILURE; }
    if (!derive_key(key, salt, aes_key)) rc = FAILURE;
    else rc = gcm(0, aes_key, blob, in->data, blob + NONCE_LEN, plain->len, plain->data, blob + blob_len - TAG_LEN);
    OPENSSL_cleanse(aes_key, sizeof aes_key);
    free(blob);
    if (rc != OK) { free(plain->data); plain->data = NULL; }
    return rc;
}

static int key_valid(const char *key)
{
    if (!key) return 0;
    for (; *key; key++) if (!isspace((unsigned char)*key)) return 1;
    return 0;
}

/* The attachment files of a filing: FilingName.NNN beside its DOL. Returns a count, or -1. */
static int list_attachments(const char *dir, const char *dolFile, char ***names)
{
    char *path = join_path(dir, ".");
    const char *dot = strrchr(dolFile, '.');
    size_t base = dot ? (size_t)(dot - dolFile) : strlen(dolFile);
    struct dirent *e;
    DIR *d;
    int count = 0;

    *names = NULL;
    if (!path) return -1;
    d = opendir(path);
    free(path);
    if (!d) return -1;
    *names = calloc(MAX_ATTACHMENTS, sizeof(char *));
    if (!*names) { closedir(d); return -1; }
    while ((e = readdir(d)) != NULL && count < MAX_ATTACHMENTS) {
        const char *n = e->d_name;
        if (strlen(n) == base + 4 && strncasecmp(n, dolFile, base) == 0 && n[base] == '.' &&
            isxdigit((unsigned char)n[base + 1]) && isxdigit((unsigned char)n[base + 2]) &&
            isxdigit((unsigned char)n[base + 3]))
            (*names)[count++] = strdup(n);
    }
    closedir(d);
    return count;
}

static void free_names(char **names, int count)
{
    int i;
    if (!names) return;
    for (i = 0; i < count; i++) free(names[i]);
    free(names);
}

/* One pass: transform the DOL and its attachments from src to dst, writing only when all
   of them were read and transformed. */
static int run(int encrypt, const char *key, const char *src, const char *dst, const char *dolFile)
{
    buf_t dol_in = {0}, dol_out = {0}, *att_out = NULL;
    char **names = NULL, *path = NULL;
    int count = 0, written = 0, i, rc, result = giCRYPTO_UNKNOWN_FAILURE;

    if (!key_valid(key)) return giCRYPTO_INVALID_KEY;
    if (!src || !dst || !dolFile || !*dolFile) return giCRYPTO_INVALID_DOL_FILE;

    if (!(path = join_path(src, dolFile))) goto end;
    rc = read_file(path, &dol_in);
    free(path); path = NULL;
    if (rc != OK) { result = rc == OPEN_FAIL ? giCRYPTO_DOL_OPEN_FAILURE : giCRYPTO_UNKNOWN_FAILURE; goto end; }
    if (encrypt) {
        size_t skip = dol_in.len >= 3 && memcmp(dol_in.data, "\xEF\xBB\xBF", 3) == 0 ? 3 : 0;
        if (dol_in.len < skip + 13 || memcmp(dol_in.data + skip, "0064****TRANS", 13) != 0) {
            result = giCRYPTO_INVALID_DOL_FILE;
            goto end;
        }
        rc = encrypt_buf(key, &dol_in, &dol_out);
    } else {
        rc = decrypt_buf(key, &dol_in, &dol_out);
    }
    if (rc != OK) {
        result = rc == BAD_FORMAT ? giCRYPTO_INVALID_DOL_FILE : rc == BAD_ALGORITHM ? giCRYPTO_UNSUPPORTED_CRYPTO_ALGORITHM
               : rc == AUTH_FAIL ? giCRYPTO_INVALID_KEY : giCRYPTO_UNKNOWN_FAILURE;
        goto end;
    }

    if ((count = list_attachments(src, dolFile, &names)) < 0) { count = 0; result = giCRYPTO_ATTACHMENT_OPEN_FAILURE; goto end; }
    if (count > 0 && !(att_out = calloc((size_t)count, sizeof(buf_t)))) goto end;
    for (i = 0; i < count; i++) {
        buf_t in = {0};
        if (!(path = join_path(src, names[i]))) goto end;
        rc = read_file(path, &in);
        free(path); path = NULL;
        if (rc != OK) { result = rc == OPEN_FAIL ? giCRYPTO_ATTACHMENT_OPEN_FAILURE : giCRYPTO_UNKNOWN_FAILURE; goto end; }
        rc = encrypt ? encrypt_buf(key, &in, &att_out[i]) : decrypt_buf(key, &in, &att_out[i]);
        free(in.data);
        if (rc != OK) {
            result = rc == BAD_ALGORITHM ? giCRYPTO_UNSUPPORTED_CRYPTO_ALGORITHM
                   : rc == BAD_FORMAT || rc == AUTH_FAIL ? giCRYPTO_INVALID_ATTACHMENT : giCRYPTO_UNKNOWN_FAILURE;
            goto end;
        }
    }

    /* Attachments first, the DOL last: a DOL in dst means the whole filing is there. */
    for (written = 0; written < count; written++) {
        if (!(path = join_path(dst, names[written]))) goto undo;
        rc = write_file(path, att_out[written].data, att_out[written].len);
        free(path); path = NULL;
        if (rc != OK) { result = giCRYPTO_ATTACHMENT_CREATE_FAILURE; goto undo; }
    }
    if (!(path = join_path(dst, dolFile))) goto undo;
    rc = write_file(path, dol_out.data, dol_out.len);
    free(path); path = NULL;
    if (rc != OK) { result = giCRYPTO_DOL_CREATE_FAILURE; goto undo; }
    result = giCRYPTO_SUCCESS;
    goto end;

undo:
    for (i = 0; i < written; i++) {
        if ((path = join_path(dst, names[i])) != NULL) { remove(path); free(path); path = NULL; }
    }
end:
    if (att_out) for (i = 0; i < count; i++) free(att_out[i].data);
    free(att_out);
    free_names(names, count);
    free(dol_in.data);
    free(dol_out.data);
    return result;
}

int EFAST_EncryptDOL(const char *KEY, const char *PlainTextPath, const char *CipherTextPath, const char *DOLBatchFile)
{
    return run(1, KEY, PlainTextPath, CipherTextPath, DOLBatchFile);
}

int EFAST_DecryptDOL(const char *KEY, const char *CipherTextPath, const char *PlainTextPath, const char *DOLBatchFile)
{
    return run(0, KEY, CipherTextPath, PlainTextPath, DOLBatchFile);
}
