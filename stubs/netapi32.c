/* Stand-in for netapi32.dll's Netbios, for the calls that EthernetAddress makes: NCBRESET, and
   NCBASTAT answered for LANA n by the machine's n-th non-loopback interface that has a hardware
   address, in interface order. */
#include <ifaddrs.h>
#include <linux/if_packet.h>
#include <net/if.h>
#include <stdint.h>
#include <string.h>

#define NCBASTAT 0x33
#define NRC_GOODRET 0x00
#define NRC_BRIDGE 0x23 /* no adapter for that LANA number */

typedef struct { /* NCB as macadress.vb lays it out, with a 32-bit buffer pointer */
    uint8_t command, retcode, lsn, num;
    uint32_t buffer;
    uint16_t length;
    char callname[16], name[16];
    uint8_t rto, sto;
    uint32_t post;
    uint8_t lana_num, cmd_cplt, reserve[10];
    uint32_t event;
} NCB;

uint8_t Netbios(NCB *ncb)
{
    struct ifaddrs *all, *i;
    int n = ncb->lana_num;

    ncb->retcode = NRC_GOODRET;
    if (ncb->command == NCBASTAT && !getifaddrs(&all)) {
        ncb->retcode = NRC_BRIDGE;
        for (i = all; i; i = i->ifa_next) {
            struct sockaddr_ll *a = (struct sockaddr_ll *)i->ifa_addr;

            if (a && a->sll_family == AF_PACKET && a->sll_halen == 6 && !(i->ifa_flags & IFF_LOOPBACK) && n-- == 0) {
                memcpy((void *)(uintptr_t)ncb->buffer, a->sll_addr, ncb->length < 6 ? ncb->length : 6);
                ncb->retcode = NRC_GOODRET;
                break;
            }
        }
        freeifaddrs(all);
    }
    ncb->cmd_cplt = ncb->retcode;
    return ncb->retcode;
}
