/* Stand-in for the handheld's system library Iphlpapi (IP Helper), written from its caller
   (clsNetworkAdapters.vb); built as lib/libIphlpapi.so by build.sh. GetAdaptersInfo lists this
   machine's network interfaces (getifaddrs) as 640-byte records in the handheld's 32-bit layout:
   name (also the description), MAC address, index, type (loopback 24, any other 6) and the first
   IPv4 address and mask; the other lists stay empty. Next holds a 32-bit pointer into the
   caller's buffer, so that buffer must lie below 2 GiB (coredll's LocalAlloc). */
#include <arpa/inet.h>
#include <ifaddrs.h>
#include <net/if.h>
#include <netpacket/packet.h>
#include <stdint.h>
#include <string.h>

#define REC 640
#define PUT32(p, off, v) (*(uint32_t *)((p) + (off)) = (uint32_t)(v))

int GetAdaptersInfo(unsigned char *buf, unsigned *len)
{
    struct ifaddrs *ifs, *a, *b;
    unsigned n = 0;
    unsigned char *r, *last = 0;
    if (getifaddrs(&ifs)) return 31; /* ERROR_GEN_FAILURE */
    for (a = ifs; a; a = a->ifa_next) { /* one record per name, in first-seen order */
        for (b = ifs; strcmp(b->ifa_name, a->ifa_name); b = b->ifa_next) {}
        n += b == a;
    }
    if (!n || !buf || *len < n * REC) {
        *len = n * REC;
        freeifaddrs(ifs);
        return n ? 111 : 232; /* ERROR_BUFFER_OVERFLOW, ERROR_NO_DATA */
    }
    memset(buf, 0, n * REC);
    for (a = ifs; a; a = a->ifa_next) {
        for (b = ifs; strcmp(b->ifa_name, a->ifa_name); b = b->ifa_next) {}
        if (b == a) {
            r = last ? last + REC : buf;
            if (last) PUT32(last, 0, (uintptr_t)r);
            last = r;
            strncpy((char *)r + 8, a->ifa_name, 259);
            strncpy((char *)r + 268, a->ifa_name, 131);
            PUT32(r, 412, if_nametoindex(a->ifa_name));
            PUT32(r, 416, a->ifa_flags & IFF_LOOPBACK ? 24 : 6);
            PUT32(r, 424, (uintptr_t)(r + 428)); /* CurrentIpAddress: the first of the list */
        } else { /* a further entry for the record of the same name */
            for (r = buf; strcmp((char *)r + 8, a->ifa_name); r += REC) {}
        }
        if (a->ifa_addr && a->ifa_addr->sa_family == AF_PACKET) {
            struct sockaddr_ll *l = (struct sockaddr_ll *)a->ifa_addr;
            unsigned h = l->sll_halen > 8 ? 8 : l->sll_halen;
            PUT32(r, 400, h);
            memcpy(r + 404, l->sll_addr, h);
        } else if (a->ifa_addr && a->ifa_addr->sa_family == AF_INET && !r[432]) {
            inet_ntop(AF_INET, &((struct sockaddr_in *)a->ifa_addr)->sin_addr, (char *)r + 432, 16);
            if (a->ifa_netmask)
                inet_ntop(AF_INET, &((struct sockaddr_in *)a->ifa_netmask)->sin_addr, (char *)r + 448, 16);
        }
    }
    freeifaddrs(ifs);
    return 0;
}
