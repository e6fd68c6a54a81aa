/* Stand-in for the SROM library SROMConfig.dll (built as libSROMConfig.so): reads the SROM of a
 * node of the simulated CAN bus (declared for the cancomm stand-in, see stubs/cancomm/cancomm.c,
 * lines "NODE srom TYPE VALUE") and writes it to the named file. The lock guards the SROM access
 * within this process; reading needs it. */
#include <stdio.h>
#include <stdint.h>

int cancomm_sim_srom(int node, const uint8_t **data);

static int locked, node = -1, length = -1;
static const uint8_t *srom;

int fnSromCfg_RequestLock(uint16_t timeout) { return locked ? 0 : (locked = 1); }
int fnSromCfg_ReleaseLock(void) { return locked ? !(locked = 0) : 0; }
int fnSromCfg_IHaveLock(void) { return locked; }
int fnSromCfg_SetNodeId(uint16_t nodeId) { node = nodeId; length = -1; return 1; }

int fnSromCfg_ReadSROM(void)
{
    length = locked ? cancomm_sim_srom(node, &srom) : -1;
    return length >= 0;
}

int fnSromCfg_WriteSROMFile(const char *fileName)
{
    FILE *f = length >= 0 ? fopen(fileName, "wb") : NULL;
    if (!f) return 0;
    int ok = fwrite(srom, 1, length, f) == (size_t)length;
    return fclose(f) == 0 && ok;
}

int fnSromCfg_Release(void) { locked = 0; node = length = -1; return 1; }
