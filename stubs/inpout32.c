/*
 * Stand-in for the inpout32.dll port driver, which is not to be had on this machine. It drives
 * no hardware: it keeps one byte for each port address in memory. Out32 stores the low byte of
 * the value, and Inp32 returns what was last written to that address (0 before anything was).
 */
static unsigned char ports[65536];

int Inp32(int address)
{
    return ports[address & 0xFFFF];
}

void Out32(int address, int value)
{
    ports[address & 0xFFFF] = (unsigned char)value;
}
