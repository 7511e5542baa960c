/* Stand-in for the CSR TestEngine library and the modules behind it. A module is a subfolder of
 * the folder that CSR_DEVICES names (csr0, csr1, ...): its file "chip" holds the chip's display
 * name and "pskeys" its PS keys, one key a line, as in a PSR file: "&0108 = 6C5A 6164".
 * Functions return 1 on success and 0 on failure; openTestEngine returns 0 when there is no
 * module. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define MAX_HANDLES 64
#define MAX_KEYS 1024
#define MAX_WORDS 512

typedef struct { unsigned id; unsigned len; uint16_t words[MAX_WORDS]; } key_t_;
typedef struct { unsigned count; key_t_ keys[MAX_KEYS]; } store_t;

static char *modules[MAX_HANDLES];

static const char *module_of(uint32_t handle) {
    return handle >= 1 && handle <= MAX_HANDLES ? modules[handle - 1] : NULL;
}

static void file_of(char *out, size_t size, const char *module, const char *name) {
    snprintf(out, size, "%s/%s", module, name);
}

/* Reads PSR text: "&KEY = WORD WORD ...", hex; "//" starts a comment. Later lines win. */
static int load_psr(const char *path, store_t *store, int merge) {
    FILE *f = fopen(path, "r");
    char line[8192];
    if (!merge) store->count = 0;
    if (!f) return 0;
    while (fgets(line, sizeof line, f)) {
        char *comment = strstr(line, "//"), *p, *end;
        unsigned id, i;
        key_t_ *key = NULL;
        if (comment) *comment = 0;
        p = strchr(line, '&');
        if (!p) continue;
        id = (unsigned)strtoul(p + 1, &end, 16);
        p = strchr(end, '=');
        if (!p) continue;
        for (i = 0; i < store->count; i++)
            if (store->keys[i].id == id) key = &store->keys[i];
        if (!key) {
            if (store->count == MAX_KEYS) continue;
            key = &store->keys[store->count++];
            key->id = id;
        }
        key->len = 0;
        for (p = p + 1;;) {
            unsigned long word = strtoul(p, &end, 16);
            if (end == p || key->len == MAX_WORDS) break;
            key->words[key->len++] = (uint16_t)word;
            p = end;
        }
    }
    fclose(f);
    return 1;
}

static int by_id(const void *a, const void *b) {
    return (int)((const key_t_ *)a)->id - (int)((const key_t_ *)b)->id;
}

static int save_keys(const char *module, store_t *store) {
    char path[4096];
    unsigned i, j;
    FILE *f;
    file_of(path, sizeof path, module, "pskeys");
    f = fopen(path, "w");
    if (!f) return 0;
    qsort(store->keys, store->count, sizeof(key_t_), by_id);
    for (i = 0; i < store->count; i++) {
        fprintf(f, "&%04X =", store->keys[i].id);
        for (j = 0; j < store->keys[i].len; j++) fprintf(f, " %04X", store->keys[i].words[j]);
        fprintf(f, "\n");
    }
    fclose(f);
    return 1;
}

static store_t *load_keys(const char *module) {
    static store_t store;
    char path[4096];
    file_of(path, sizeof path, module, "pskeys");
    load_psr(path, &store, 0);
    return &store;
}

static key_t_ *find_key(store_t *store, unsigned id) {
    unsigned i;
    for (i = 0; i < store->count; i++)
        if (store->keys[i].id == id) return &store->keys[i];
    return NULL;
}

static int set_key(const char *module, unsigned id, const uint16_t *words, unsigned len) {
    store_t *store = load_keys(module);
    key_t_ *key = find_key(store, id);
    if (len > MAX_WORDS) return 0;
    if (!key) {
        if (store->count == MAX_KEYS) return 0;
        key = &store->keys[store->count++];
        key->id = id;
    }
    key->len = len;
    memcpy(key->words, words, len * sizeof(uint16_t));
    return save_keys(module, store);
}

/* The transport names the module by its last part: \\.\csr0 is the folder csr0. */
uint32_t openTestEngine(int transport, const char *transDescr, int dataRate, int retryTimeOut, int usbTimeOut) {
    const char *root = getenv("CSR_DEVICES"), *name = strrchr(transDescr, '\\');
    char path[4096];
    FILE *f;
    int i;
    name = name ? name + 1 : transDescr;
    if (!root || !*name) return 0;
    snprintf(path, sizeof path, "%s/%s/chip", root, name);
    f = fopen(path, "r");
    if (!f) return 0;
    fclose(f);
    for (i = 0; i < MAX_HANDLES; i++)
        if (!modules[i]) {
            snprintf(path, sizeof path, "%s/%s", root, name);
            modules[i] = strdup(path);
            return (uint32_t)i + 1;
        }
    return 0;
}

int closeTestEngine(uint32_t handle) {
    if (!module_of(handle)) return 0;
    free(modules[handle - 1]);
    modules[handle - 1] = NULL;
    return 1;
}

int teGetChipDisplayName(uint32_t handle, int maxLen, char *chipName) {
    const char *module = module_of(handle);
    char path[4096];
    FILE *f;
    if (!module || maxLen < 1) return 0;
    file_of(path, sizeof path, module, "chip");
    f = fopen(path, "r");
    if (!f) return 0;
    if (!fgets(chipName, maxLen, f)) chipName[0] = 0;
    chipName[strcspn(chipName, "\r\n")] = 0;
    fclose(f);
    return 1;
}

int bccmdSetColdReset(uint32_t handle, int delay) {
    return module_of(handle) ? 1 : 0;
}

int psRead(uint32_t handle, uint16_t psKey, uint16_t store, uint16_t arrayLen, uint16_t *data, uint16_t *len) {
    const char *module = module_of(handle);
    key_t_ *key;
    if (!module || !(key = find_key(load_keys(module), psKey))) return 0;
    *len = key->len < arrayLen ? key->len : arrayLen;
    memcpy(data, key->words, *len * sizeof(uint16_t));
    return 1;
}

int psWrite(uint32_t handle, uint16_t psKey, uint16_t store, uint16_t len, const uint16_t *data) {
    const char *module = module_of(handle);
    return module ? set_key(module, psKey, data, len) : 0;
}

int psClear(uint32_t handle, uint16_t psKey, uint16_t store) {
    const char *module = module_of(handle);
    store_t *keys;
    key_t_ *key;
    if (!module) return 0;
    keys = load_keys(module);
    if ((key = find_key(keys, psKey)) != NULL) *key = keys->keys[--keys->count];
    return save_keys(module, keys);
}

int psSize(uint32_t handle, uint16_t psKey, uint16_t store, uint16_t *len) {
    const char *module = module_of(handle);
    key_t_ *key;
    if (!module || !(key = find_key(load_keys(module), psKey))) return 0;
    *len = (uint16_t)key->len;
    return 1;
}

int psFactoryRestoreAll(uint32_t handle) {
    const char *module = module_of(handle);
    store_t *keys;
    if (!module) return 0;
    keys = load_keys(module);
    keys->count = 0;
    return save_keys(module, keys);
}

/* The file name comes in Windows form: backslashes stand for slashes. */
int psMergeFromFile(uint32_t handle, const char *fileName) {
    const char *module = module_of(handle);
    char path[4096], *p;
    store_t *keys;
    if (!module) return 0;
    snprintf(path, sizeof path, "%s", fileName);
    for (p = path; *p; p++)
        if (*p == '\\') *p = '/';
    keys = load_keys(module);
    return load_psr(path, keys, 1) ? save_keys(module, keys) : 0;
}

/* The Bluetooth address is key 0x0001: lap high word, lap low word, uap, nap. */
int psReadBdAddr(uint32_t handle, uint32_t *lap, uint32_t *uap, uint32_t *nap) {
    uint16_t words[4], len = 0;
    if (!psRead(handle, 0x0001, 0, 4, words, &len) || len < 4) return 0;
    *lap = ((uint32_t)words[0] << 16) | words[1];
    *uap = words[2];
    *nap = words[3];
    return 1;
}

int psWriteBdAddr(uint32_t handle, uint32_t lap, uint32_t uap, uint32_t nap) {
    uint16_t words[4] = { (uint16_t)(lap >> 16), (uint16_t)(lap & 0xFFFF), (uint16_t)uap, (uint16_t)nap };
    return psWrite(handle, 0x0001, 0, 4, words);
}
