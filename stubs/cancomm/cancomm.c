/* Stand-in for the CAN board driver cancomm.dll (built as libcancomm.so): a simulated CANopen bus.
 *
 * The bus is declared in a text file named by the environment variable CANCOMM_BUS and read when
 * the board is opened (QD_InitBoard); without that file QD_InitBoard fails, as with no board.
 * One value a line, '#' starts a comment:
 *     NODE INDEX SUBINDEX TYPE VALUE      an object value, e.g.  5 1008 0 str Temperature Module
 *     NODE srom TYPE VALUE                the node's SROM (read by the SROMConfig stand-in)
 * NODE 1..127, INDEX hex, SUBINDEX decimal; TYPE u8 u16 u32 u64 s8 s16 s32 s64 f32 f64 (a number),
 * str (the rest of the line) or bin (hex bytes). A node answers once a line names it.
 * SDO reads and writes work on these values; no PDO, sync or emergency message ever arrives. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>
#include <time.h>

#define MAX_VALUES 1024
#define R_OK 0
#define R_ABORT 4
#define R_NO_NODE 5
#define R_EMPTY 9
#define R_SDO_TIMEOUT 10
#define R_INVHNDL (-7)
#define R_NOTFOUND (-34)
#define SDO_NO_OBJECT 0x06020000u

typedef struct { int node, index, sub, len; uint8_t data[256]; } value_t;   /* index -1: SROM */
typedef void (*callback_t)(uint8_t queue, uint8_t line);

static value_t values[MAX_VALUES];
static int nvalues, board, nodes[128];

static int encode(const char *type, const char *text, uint8_t *out)
{
    static const char *names[] = {"u8", "s8", "u16", "s16", "u32", "s32", "u64", "s64"};
    for (int i = 0; i < 8; i++)
        if (!strcmp(type, names[i])) {
            long long v = strtoll(text, NULL, 0);
            memcpy(out, &v, 1 << (i / 2));              /* little-endian, as the driver returns */
            return 1 << (i / 2);
        }
    if (!strcmp(type, "f32")) { float f = strtof(text, NULL); memcpy(out, &f, 4); return 4; }
    if (!strcmp(type, "f64")) { double d = strtod(text, NULL); memcpy(out, &d, 8); return 8; }
    if (!strcmp(type, "str")) { int n = strlen(text); if (n > 255) n = 255; memcpy(out, text, n); return n; }
    int n = 0;
    for (unsigned b; n < 256 && sscanf(text, " %2x", &b) == 1; n++, text += strspn(text, " ") + 2)
        out[n] = (uint8_t)b;
    return n;
}

static int load_bus(void)
{
    const char *name = getenv("CANCOMM_BUS");
    FILE *f = name ? fopen(name, "r") : NULL;
    char line[1024], word[16], type[8];
    if (!f) return 0;
    nvalues = 0;
    memset(nodes, 0, sizeof nodes);
    while (fgets(line, sizeof line, f) && nvalues < MAX_VALUES) {
        value_t *v = &values[nvalues];
        int used = 0;
        line[strcspn(line, "#\r\n")] = 0;
        for (int n = strlen(line); n > 0 && strchr(" \t", line[n - 1]); ) line[--n] = 0;
        if (sscanf(line, "%d %15s%n", &v->node, word, &used) < 2 || v->node < 1 || v->node > 127) continue;
        char *rest = line + used;
        if (!strcmp(word, "srom")) v->index = -1, v->sub = 0;
        else if (sscanf(rest, "%d%n", &v->sub, &used) == 1) v->index = (int)strtol(word, NULL, 16), rest += used;
        else continue;
        if (sscanf(rest, " %7s%n", type, &used) < 1) continue;
        rest += used + strspn(rest + used, " \t");
        v->len = encode(type, rest, v->data);
        nodes[v->node] = 1;
        nvalues++;
    }
    fclose(f);
    return 1;
}

/* The object's value, or NULL. */
static value_t *find(int node, int index, int sub)
{
    for (int i = 0; i < nvalues; i++)
        if (values[i].node == node && values[i].index == index && values[i].sub == sub) return &values[i];
    return NULL;
}

/* ok when h is the open board's handle, else R_INVHNDL: the answer of the calls that only check the handle. */
static short on_board(uint16_t h, short ok)
{
    return board && h == board ? ok : R_INVHNDL;
}

/* SDO transfer: answers as a device would, with an abort code in cnf when the object is missing. */
static short sdo(uint16_t h, int node, int index, int sub, uint8_t *cnf, value_t **v)
{
    uint32_t abort_code = SDO_NO_OBJECT;
    if (h != board || !board) return R_INVHNDL;
    if (node < 1 || node > 127 || !nodes[node]) return R_SDO_TIMEOUT;
    if ((*v = find(node, index, sub))) return R_OK;
    memcpy(cnf, &abort_code, 4);
    return R_ABORT;
}

/* For the SROMConfig stand-in: the node's SROM, or length -1. */
int cancomm_sim_srom(int node, const uint8_t **data)
{
    value_t *v = board ? find(node, -1, 0) : NULL;
    if (!v) return -1;
    *data = v->data;
    return v->len;
}

short QD_InitBoard(uint16_t *boardhdl, uint16_t board_type, uint16_t base_address, uint8_t irq_num, uint8_t o_download)
{
    if (!load_bus()) return R_NOTFOUND;
    *boardhdl = board = 1;
    return R_OK;
}

void QD_ReleaseBoard(uint16_t boardhdl)
{
    if (boardhdl == board) board = 0, nvalues = 0;
}

short QD_InitInterface(uint16_t boardhdl, uint8_t baudtable, uint8_t baudrate)
{
    return on_board(boardhdl, R_OK);
}

short QD_AddNode(uint16_t boardhdl, uint8_t node_no, uint16_t profil, uint16_t dev_type, uint16_t guardtime, uint16_t lifetime)
{
    return on_board(boardhdl, R_OK);
}

short QD_SearchNode(uint16_t boardhdl, uint8_t node_no)
{
    if (boardhdl != board || !board) return R_INVHNDL;
    return node_no < 128 && nodes[node_no] ? R_OK : R_NO_NODE;
}

short QD_DeleteNode(uint16_t boardhdl, uint8_t node_no) { return on_board(boardhdl, R_OK); }
short QD_SetOperational(uint16_t boardhdl, uint8_t node_no) { return QD_SearchNode(boardhdl, node_no); }
short QD_SetPreOperational(uint16_t boardhdl, uint8_t node_no) { return QD_SearchNode(boardhdl, node_no); }

short QD_WriteSDO(uint16_t boardhdl, int node_no, uint8_t sdo_no, uint16_t idx, uint16_t subidx, uint16_t txlen,
                  const uint8_t *p_txdata, uint8_t *p_cnfdata)
{
    value_t *v;
    short rc = sdo(boardhdl, node_no, idx, subidx, p_cnfdata, &v);
    if (rc == R_OK) v->len = txlen > 256 ? 256 : txlen, memcpy(v->data, p_txdata, v->len);
    return rc;
}

short QD_ReadSDO(uint16_t boardhdl, uint8_t node_no, uint8_t sdo_no, uint16_t idx, uint16_t subidx, uint16_t *p_rxlen,
                 uint8_t *p_rxdat, uint8_t *p_cnfdata)
{
    value_t *v;
    short rc = sdo(boardhdl, node_no, idx, subidx, p_cnfdata, &v);
    if (rc == R_OK) *p_rxlen = v->len, memcpy(p_rxdat, v->data, v->len);
    return rc;
}

/* Seconds since 1899-12-30, the origin QdCan converts time stamps from. */
double QD_TimeStamp(void)
{
    struct timespec t;
    clock_gettime(CLOCK_REALTIME, &t);
    return t.tv_sec + t.tv_nsec / 1e9 + 25569.0 * 86400;
}

short QD_DefineCallbacks(uint16_t boardhdl, callback_t rx_pdo, callback_t emergency, callback_t net_event, callback_t sync)
{
    return on_board(boardhdl, R_OK);
}

short QD_CreatePDO(uint16_t boardhdl, uint8_t node_no, uint8_t pdo_no, uint16_t pdo_type, uint16_t mode, uint16_t length,
                   uint16_t prio, uint16_t cop_id, uint16_t inhibittime)
{
    return QD_SearchNode(boardhdl, node_no);
}

short QD_ReadPDOEx(uint16_t boardhdl, uint8_t *node_no, uint8_t *pdo_no, uint8_t *rxlen, uint8_t *p_rxdat, double *timestamp)
{
    return on_board(boardhdl, R_EMPTY);
}

short QD_GetEmergencyObj(uint16_t boardhdl, uint8_t *node_no, uint16_t *err_value, uint8_t *err_register, uint8_t *p_err_data)
{
    return on_board(boardhdl, R_EMPTY);
}

/* Sync object (called by the option's driver wrapper): accepted, no sync message is simulated. */
short QD_DefSyncObj(uint16_t boardhdl, uint16_t period, uint16_t window) { return on_board(boardhdl, R_OK); }
short QD_EnableSync(uint16_t boardhdl, uint16_t count) { return on_board(boardhdl, R_OK); }
short QD_DisableSync(uint16_t boardhdl) { return on_board(boardhdl, R_OK); }
