/*
 * Stand-in for the dongle driver library sx32w.dll, which talks to a hardware device that
 * can't be had here. It serves the functions that DongleReader calls (SproApi.vb), with the
 * attached units read from a text file named by the environment variable SX32W_UNITS, one
 * unit a line:
 *   developerId serialHigh serialLow capacity keyFamily formFactor memorySize word0 word1 ...
 * Blank lines and lines starting with '#' are skipped. Without SX32W_UNITS no unit is attached.
 * Build: cc -shared -fPIC -o libsx32w.so sx32w.c
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

enum { OK = 0, ERR_PACKET = 1, ERR_SIZE = 2, ERR_UNITS_FILE = 3, ERR_SERVER = 4, ERR_NO_UNIT = 5, ERR_ADDRESS = 6 };
#define MAGIC 0x5358u
#define MAX_WORDS 64

typedef struct {
    uint32_t developerId, serialHigh, serialLow, capacity;
    int keyFamily, formFactor, memorySize, wordCount;
    uint16_t words[MAX_WORDS];
} Unit;

/* What lives in the caller's packet. */
typedef struct {
    uint32_t magic, initialized, developerId;
    int32_t current; /* index into units, -1 before FindFirstUnit */
} PacketState;

/* KeyInfo's layout in SproApi.vb: 68 bytes. */
typedef struct { int32_t id; uint8_t kind, state; } KeyDescriptor;
typedef struct {
    uint32_t serialLow, serialHigh, capacity, flags, revision, reserved[4];
    int32_t statusCode, count, firstOffset, lastOffset;
    KeyDescriptor primary, secondary;
} KeyInfo;

static Unit *units;
static int unitCount;

static PacketState *state(unsigned char *packet, int needInitialized)
{
    PacketState *s = (PacketState *)packet;
    if (!packet || s->magic != MAGIC || (needInitialized && !s->initialized))
        return NULL;
    return s;
}

static int load_units(const char *path)
{
    char line[1024];
    FILE *f = fopen(path, "r");
    if (!f)
        return ERR_UNITS_FILE;
    while (fgets(line, sizeof line, f)) {
        Unit u;
        int used;
        char *p = line;
        memset(&u, 0, sizeof u);
        if (sscanf(p, "%u %u %u %u %d %d %d%n", &u.developerId, &u.serialHigh, &u.serialLow,
                   &u.capacity, &u.keyFamily, &u.formFactor, &u.memorySize, &used) != 7)
            continue; /* blank, comment or short line */
        p += used;
        unsigned word;
        while (u.wordCount < MAX_WORDS && sscanf(p, "%u%n", &word, &used) == 1) {
            u.words[u.wordCount++] = (uint16_t)word;
            p += used;
        }
        units = realloc(units, sizeof(Unit) * (unitCount + 1));
        units[unitCount++] = u;
    }
    fclose(f);
    return OK;
}

void RNBOsproCleanup(void)
{
    free(units);
    units = NULL;
    unitCount = 0;
}

int16_t RNBOsproFormatPacket(unsigned char *packet, int32_t *packetSize)
{
    if (!packet || !packetSize || *packetSize < (int32_t)sizeof(PacketState))
        return ERR_SIZE;
    memset(packet, 0, sizeof(PacketState));
    ((PacketState *)packet)->magic = MAGIC;
    ((PacketState *)packet)->current = -1;
    return OK;
}

int32_t RNBOsproInitialize(unsigned char *packet)
{
    PacketState *s = state(packet, 0);
    if (!s)
        return ERR_PACKET;
    RNBOsproCleanup();
    const char *path = getenv("SX32W_UNITS");
    if (path && *path) {
        int status = load_units(path);
        if (status != OK)
            return status;
    }
    s->initialized = 1;
    return OK;
}

/* Only local units are served: no key server can be reached. */
int32_t RNBOsproSetContactServer(unsigned char *packet, char *serverName)
{
    if (!state(packet, 1))
        return ERR_PACKET;
    return (serverName == NULL || *serverName == '\0') ? OK : ERR_SERVER;
}

static int find_from(PacketState *s, int start)
{
    for (int i = start; i < unitCount; i++)
        if (units[i].developerId == s->developerId) {
            s->current = i;
            return OK;
        }
    s->current = unitCount;
    return ERR_NO_UNIT;
}

int32_t RNBOsproFindFirstUnit(unsigned char *packet, int32_t developerId)
{
    PacketState *s = state(packet, 1);
    if (!s)
        return ERR_PACKET;
    s->developerId = (uint32_t)developerId;
    return find_from(s, 0);
}

int16_t RNBOsproFindNextUnit(unsigned char *packet)
{
    PacketState *s = state(packet, 1);
    if (!s)
        return ERR_PACKET;
    if (s->current < 0 || s->current >= unitCount)
        return ERR_NO_UNIT;
    return find_from(s, s->current + 1);
}

static Unit *current_unit(unsigned char *packet)
{
    PacketState *s = state(packet, 1);
    return (s && s->current >= 0 && s->current < unitCount) ? &units[s->current] : NULL;
}

int16_t RNBOsproRead(unsigned char *packet, int32_t address, int32_t *data)
{
    Unit *u = current_unit(packet);
    if (!u)
        return ERR_NO_UNIT;
    if (address < 0 || address >= u->wordCount)
        return ERR_ADDRESS;
    *data = u->words[address];
    return OK;
}

int16_t RNBOsproGetKeyType(unsigned char *packet, int32_t *keyFamily, int32_t *formFactor, int32_t *memorySize)
{
    Unit *u = current_unit(packet);
    if (!u)
        return ERR_NO_UNIT;
    *keyFamily = u->keyFamily;
    *formFactor = u->formFactor;
    *memorySize = u->memorySize;
    return OK;
}

/* Writes the KeyInfo of the unit-th unit (counted from 1) of developerId. */
int16_t RNBOsproGetKeyInfoEx(unsigned char *packet, uint32_t developerId, uint32_t unit, uint32_t reserved,
                             unsigned char *keyInfo, uint32_t size)
{
    (void)reserved;
    if (!state(packet, 1))
        return ERR_PACKET;
    if (!keyInfo || size < sizeof(KeyInfo))
        return ERR_SIZE;
    for (int i = 0; i < unitCount; i++)
        if (units[i].developerId == developerId && --unit == 0) {
            KeyInfo info;
            memset(&info, 0, sizeof info);
            info.serialLow = units[i].serialLow;
            info.serialHigh = units[i].serialHigh;
            info.capacity = units[i].capacity;
            memcpy(keyInfo, &info, sizeof info);
            return OK;
        }
    return ERR_NO_UNIT;
}
