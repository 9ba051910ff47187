/* Stand-in for MasterRD.dll, the SL500 RFID reader's native library (built by gcc as
 * libMasterRD.so). A reader is a folder $BIOMETRIZE_DEVICES/rfid/<port>/; the card on it is the
 * file card.txt there: a line "serial 0A1B2C3D", optional lines "key <sector> FFFFFFFFFFFF" (the
 * default key), and lines "block <n> <32 hex digits>" for the blocks written so far (others read as
 * zeros). Writes, value blocks and purse operations change the file, as they change a card. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define BLOCKS 64
typedef struct { unsigned char serial[4]; unsigned char keys[16][6]; unsigned char blocks[BLOCKS][16]; } Card;

static char reader[4096];
static int authenticated_sector = -1;

static void card_path(char *path, size_t size) { snprintf(path, size, "%s/card.txt", reader); }

static int hex_bytes(const char *text, unsigned char *out, int count)
{
    int i;
    unsigned int v;
    for (i = 0; i < count; i++) {
        if (sscanf(text + 2 * i, "%2x", &v) != 1) return -1;
        out[i] = (unsigned char)v;
    }
    return 0;
}

static int load(Card *card)
{
    char path[4200], line[256], hex[64];
    int n;
    FILE *f;
    if (!reader[0]) return -1;
    card_path(path, sizeof path);
    f = fopen(path, "r");
    if (!f) return -1;
    memset(card, 0, sizeof *card);
    memset(card->keys, 0xFF, sizeof card->keys);
    while (fgets(line, sizeof line, f)) {
        if (sscanf(line, "serial %8s", hex) == 1) hex_bytes(hex, card->serial, 4);
        else if (sscanf(line, "key %d %12s", &n, hex) == 2 && n >= 0 && n < 16) hex_bytes(hex, card->keys[n], 6);
        else if (sscanf(line, "block %d %32s", &n, hex) == 2 && n >= 0 && n < BLOCKS) hex_bytes(hex, card->blocks[n], 16);
    }
    fclose(f);
    return 0;
}

static int save(const Card *card)
{
    char path[4200];
    int i, j;
    static const unsigned char zero[16];
    FILE *f;
    card_path(path, sizeof path);
    f = fopen(path, "w");
    if (!f) return -1;
    fprintf(f, "serial %02X%02X%02X%02X\n", card->serial[0], card->serial[1], card->serial[2], card->serial[3]);
    for (i = 0; i < 16; i++) {
        static const unsigned char def[6] = {0xFF, 0xFF, 0xFF, 0xFF, 0xFF, 0xFF};
        if (memcmp(card->keys[i], def, 6) == 0) continue;
        fprintf(f, "key %d ", i);
        for (j = 0; j < 6; j++) fprintf(f, "%02X", card->keys[i][j]);
        fprintf(f, "\n");
    }
    for (i = 0; i < BLOCKS; i++) {
        if (memcmp(card->blocks[i], zero, 16) == 0) continue;
        fprintf(f, "block %d ", i);
        for (j = 0; j < 16; j++) fprintf(f, "%02X", card->blocks[i][j]);
        fprintf(f, "\n");
    }
    return fclose(f);
}

int rf_init_com(int port, int baud)
{
    const char *root = getenv("BIOMETRIZE_DEVICES");
    char path[4096];
    FILE *probe;
    if (!root) return -1;
    snprintf(path, sizeof path, "%s/rfid/%d/.", root, port);
    probe = fopen(path, "r");
    if (!probe) return -1;
    fclose(probe);
    snprintf(reader, sizeof reader, "%s/rfid/%d", root, port);
    authenticated_sector = -1;
    return 0;
}

int rf_ClosePort(void)
{
    if (!reader[0]) return -1;
    reader[0] = 0;
    return 0;
}

int rf_request(short icdev, unsigned char model, short *tag_type)
{
    Card card;
    if (load(&card) != 0) return 1;
    *tag_type = 0x0004;
    return 0;
}

int rf_anticoll(short icdev, unsigned char bcnt, unsigned char *snr, unsigned char *length)
{
    Card card;
    if (load(&card) != 0) return 1;
    memcpy(snr, card.serial, 4);
    *length = 4;
    return 0;
}

int rf_select(short icdev, unsigned char *snr, unsigned char srclen, unsigned char *size)
{
    Card card;
    if (load(&card) != 0 || srclen != 4 || memcmp(snr, card.serial, 4) != 0) return 1;
    *size = 0x08;
    authenticated_sector = -1;
    return 0;
}

int rf_M1_authentication2(short icdev, unsigned char model, unsigned char block, unsigned char *key)
{
    Card card;
    if (load(&card) != 0 || block >= BLOCKS) return 1;
    if (memcmp(card.keys[block / 4], key, 6) != 0) { authenticated_sector = -1; return 1; }
    authenticated_sector = block / 4;
    return 0;
}

int rf_halt(short icdev) { authenticated_sector = -1; return reader[0] ? 0 : 1; }

static int block_ready(Card *card, unsigned char block)
{
    return load(card) == 0 && block < BLOCKS && block / 4 == authenticated_sector;
}

int rf_M1_read(short icdev, unsigned char block, unsigned char *buffer, unsigned char *length)
{
    Card card;
    if (!block_ready(&card, block)) return 1;
    memcpy(buffer, card.blocks[block], 16);
    *length = 16;
    return 0;
}

int rf_M1_write(short icdev, unsigned char block, unsigned char *buffer)
{
    Card card;
    if (!block_ready(&card, block) || block == 0) return 1;
    memcpy(card.blocks[block], buffer, 16);
    return save(&card);
}

/* A value block: the value, its complement and the value again (little endian), then the block's
 * address, its complement, the address and its complement. */
static void set_value(unsigned char *b, unsigned char block, int value)
{
    int i;
    for (i = 0; i < 4; i++) {
        b[i] = b[8 + i] = (unsigned char)(value >> (8 * i));
        b[4 + i] = (unsigned char)~b[i];
    }
    b[12] = b[14] = block;
    b[13] = b[15] = (unsigned char)~block;
}

static int get_value(const unsigned char *b, int *value)
{
    int i;
    for (i = 0; i < 4; i++)
        if (b[i] != b[8 + i] || b[i] != (unsigned char)~b[4 + i]) return 1;
    *value = b[0] | b[1] << 8 | b[2] << 16 | b[3] << 24;
    return 0;
}

int rf_M1_initval(short icdev, unsigned char block, int value)
{
    Card card;
    if (!block_ready(&card, block) || block == 0) return 1;
    set_value(card.blocks[block], block, value);
    return save(&card);
}

static int add_value(unsigned char block, int delta)
{
    Card card;
    int value;
    if (!block_ready(&card, block) || get_value(card.blocks[block], &value) != 0) return 1;
    set_value(card.blocks[block], block, value + delta);
    return save(&card);
}

int rf_M1_increment(short icdev, unsigned char block, int value) { return add_value(block, value); }

int rf_M1_decrement(short icdev, unsigned char block, int value) { return add_value(block, -value); }

int rf_M1_readval(short icdev, unsigned char block, int *value)
{
    Card card;
    if (!block_ready(&card, block)) return 1;
    return get_value(card.blocks[block], value);
}

int rf_light(short icdev, int color) { return reader[0] ? 0 : 1; }

int rf_beep(short icdev, int time) { return reader[0] ? 0 : 1; }
