/* Stand-in for the TestEngine library (chip test commands over UART/USB/SPI): simulates the boards of the
   simulated hardware file. */
#include <stdio.h>
#include <string.h>
#include "../common/hw.h"

int teGetVersion(char *version)
{
    strcpy(version, "TestEngine stand-in 1.0");
    return 1;
}

int teGetAvailableSpiPorts(unsigned short *maxLen, char *ports, char *trans, unsigned short *count)
{
    return hw_spi_ports(maxLen, ports, trans, count) == 0 ? 1 : 0;
}
