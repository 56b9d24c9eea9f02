/*
 * Stand-in for the Windows DLL iphlpapi.dll, which can't be had here: only SendARP, the one
 * function NetTools.Resolve_IP2MAC calls. Built by stubs/Makefile as libiphlpapi.so, which Mono
 * loads for "iphlpapi.dll" from LD_LIBRARY_PATH.
 *
 * It looks DestIP up in the kernel's ARP table (/proc/net/arp). When the entry is missing it
 * sends one datagram to the address, which makes the kernel resolve it, and looks again for at
 * most a second.
 */
#include <arpa/inet.h>
#include <netinet/in.h>
#include <stdio.h>
#include <string.h>
#include <sys/socket.h>
#include <unistd.h>

#define NO_ERROR 0
#define ERROR_BAD_NET_NAME 67
#define ATF_COM 0x2

/* Fills mac with the complete ARP entry for ip; returns 1 when there is one. */
static int lookup(const char *ip, unsigned char mac[6])
{
    char line[256], addr[64], hw[64];
    unsigned int type, flags, m[6];
    int found = 0, i;
    FILE *f = fopen("/proc/net/arp", "r");

    if (!f)
        return 0;
    if (!fgets(line, sizeof line, f)) { /* header */
        fclose(f);
        return 0;
    }
    while (!found && fgets(line, sizeof line, f)) {
        if (sscanf(line, "%63s %x %x %63s", addr, &type, &flags, hw) != 4)
            continue;
        if (strcmp(addr, ip) != 0 || !(flags & ATF_COM))
            continue;
        if (sscanf(hw, "%x:%x:%x:%x:%x:%x", &m[0], &m[1], &m[2], &m[3], &m[4], &m[5]) == 6) {
            for (i = 0; i < 6; i++)
                mac[i] = (unsigned char)m[i];
            found = 1;
        }
    }
    fclose(f);
    return found;
}

static void prompt(struct in_addr dest)
{
    struct sockaddr_in to;
    int s = socket(AF_INET, SOCK_DGRAM, 0);

    if (s < 0)
        return;
    memset(&to, 0, sizeof to);
    to.sin_family = AF_INET;
    to.sin_port = htons(9); /* discard */
    to.sin_addr = dest;
    sendto(s, "", 0, 0, (struct sockaddr *)&to, sizeof to);
    close(s);
}

/* DestIP holds the address bytes in network order; SrcIP is not used. */
unsigned int SendARP(unsigned int DestIP, unsigned int SrcIP, unsigned char *pMacAddr, int *PhyAddrLen)
{
    struct in_addr dest;
    unsigned char mac[6];
    char ip[INET_ADDRSTRLEN];
    int tries;

    (void)SrcIP;
    dest.s_addr = DestIP;
    inet_ntop(AF_INET, &dest, ip, sizeof ip);
    for (tries = 0; !lookup(ip, mac); tries++) {
        if (tries == 20)
            return ERROR_BAD_NET_NAME;
        if (tries == 0)
            prompt(dest);
        usleep(50000);
    }
    memcpy(pMacAddr, mac, *PhyAddrLen < 6 ? *PhyAddrLen : 6);
    *PhyAddrLen = 6;
    return NO_ERROR;
}
