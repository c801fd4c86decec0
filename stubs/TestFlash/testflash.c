/* Stand-in for the TestFlash library (flash programming over SPI): simulates the flash of the boards of the
   simulated hardware file. */
#include <stdio.h>
#include <string.h>
#include "../common/hw.h"

int flGetVersion(char *version)
{
    strcpy(version, "TestFlash stand-in 1.0");
    return 0;
}

int flGetAvailableSpiPorts(unsigned short *maxLen, char *ports, char *trans, unsigned short *count)
{
    return hw_spi_ports(maxLen, ports, trans, count) == 0 ? 0 : -1;
}
