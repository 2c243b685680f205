/* Stand-in for the Windows wininet.dll, built as libwininet.so beside AppLaunch.exe: only
   InternetGetConnectedState, with the Windows types (DWORD flags and reserved, BOOL result).
   A network interface other than loopback that is up counts as a LAN connection. */
#include <ifaddrs.h>
#include <net/if.h>
#include <stddef.h>
#include <stdint.h>

#define INTERNET_CONNECTION_LAN 2

int InternetGetConnectedState(uint32_t *flags, uint32_t reserved)
{
    struct ifaddrs *list, *entry;

    *flags = 0;
    if (getifaddrs(&list) != 0)
        return 0;
    for (entry = list; entry != NULL; entry = entry->ifa_next)
        if ((entry->ifa_flags & IFF_UP) && !(entry->ifa_flags & IFF_LOOPBACK))
            *flags = INTERNET_CONNECTION_LAN;
    freeifaddrs(list);
    return *flags != 0;
}
