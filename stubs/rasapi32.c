/* Stand-in for rasapi32.dll, the Windows dial-up service, with no modem or ADSL line behind it:
   the phonebook is the INI-style file named by RASPHONE_PBK, and dialling puts the line's next
   address (203.0.113.1, .2, ...) on the link interface named after the entry, as Windows names a
   dial-up link; hanging up takes it off again. */
#include <iconv.h>
#include <net/if.h>
#include <netinet/in.h>
#include <arpa/inet.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <sys/socket.h>
#include <unistd.h>

#define ERROR_INVALID_HANDLE 6
#define ERROR_CANNOT_FIND_PHONEBOOK_ENTRY 623

typedef struct { /* RASDIALPARAMS as adsl.vb lays it out: UTF-16 */
    int32_t size;
    uint16_t entry[257], phone[129], callback[129], user[257], password[257], domain[16];
    int32_t subentry;
    uint32_t callback_id;
} RASDIALPARAMS;

typedef struct { /* RASCONN: CharSet Auto, 8-bit under Mono */
    int32_t size;
    intptr_t handle;
    char entry[257], device_type[17], device_name[129], phonebook[260];
    int32_t subentry;
    uint8_t guid[16];
} RASCONN;

static char connected[1024];
static int dials;

static void convert(const char *to, const char *from, const void *in, size_t in_len, void *out, size_t out_len)
{
    iconv_t cd = iconv_open(to, from);
    char *i = (char *)in, *o = out;
    memset(out, 0, out_len);
    out_len -= 4;
    iconv(cd, &i, &in_len, &o, &out_len);
    iconv_close(cd);
}

/* Looks the entry up in the phonebook; fills user and password, returns 0 or 623. */
static int find_entry(RASDIALPARAMS *p, char *entry)
{
    char line[1024], want[1024], user[1024] = "", password[1024] = "";
    size_t n = 0;
    int found = 0, in_entry = 0;
    const char *path = getenv("RASPHONE_PBK");
    FILE *f = path ? fopen(path, "r") : NULL;

    while (n < 256 && p->entry[n]) n++;
    convert("UTF-8", "UTF-16LE", p->entry, n * 2, entry, 1024);
    snprintf(want, sizeof want, "[%s]", entry);
    while (f && *entry && fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        if (line[0] == '[') found |= in_entry = !strcmp(line, want);
        else if (in_entry && !strncmp(line, "UserName=", 9)) strcpy(user, line + 9);
        else if (in_entry && !strncmp(line, "Password=", 9)) strcpy(password, line + 9);
    }
    if (f) fclose(f);
    if (!found) return ERROR_CANNOT_FIND_PHONEBOOK_ENTRY;
    convert("UTF-16LE", "UTF-8", user, strlen(user), p->user, sizeof p->user);
    convert("UTF-16LE", "UTF-8", password, strlen(password), p->password, sizeof p->password);
    return 0;
}

/* Sets the link's address (0.0.0.0 takes it off) and brings the link up or down. */
static void line(const char *name, in_addr_t address, int up)
{
    struct ifreq r = { 0 };
    struct sockaddr_in *a = (struct sockaddr_in *)&r.ifr_addr;
    int s = socket(AF_INET, SOCK_DGRAM, 0);

    strncpy(r.ifr_name, name, IFNAMSIZ - 1);
    a->sin_family = AF_INET;
    a->sin_addr.s_addr = address;
    ioctl(s, SIOCSIFADDR, &r);
    ioctl(s, SIOCGIFFLAGS, &r);
    r.ifr_flags = up ? r.ifr_flags | IFF_UP : r.ifr_flags & ~IFF_UP;
    ioctl(s, SIOCSIFFLAGS, &r);
    close(s);
}

int RasGetEntryDialParams(const char *phonebook, RASDIALPARAMS *p, int32_t *password_saved)
{
    char entry[1024];
    int e = find_entry(p, entry);

    if (!e) *password_saved = 1;
    return e;
}

int RasDialW(void *extensions, const uint16_t *phonebook, RASDIALPARAMS *p, int notifier_type, void *notifier, int32_t *handle)
{
    char entry[1024], address[16];
    int e = find_entry(p, entry);

    if (e) return e;
    snprintf(address, sizeof address, "203.0.113.%d", ++dials);
    line(entry, inet_addr(address), 1);
    strcpy(connected, entry);
    *handle = 1;
    return 0;
}

int RasEnumConnections(RASCONN *c, int32_t *size, int32_t *count)
{
    *count = 0;
    if (!*connected) return 0;
    c->handle = 1;
    strncpy(c->entry, connected, sizeof c->entry - 1);
    *count = 1;
    return 0;
}

int RasHangUp(intptr_t handle)
{
    if (handle != 1 || !*connected) return ERROR_INVALID_HANDLE;
    line(connected, 0, 0);
    *connected = 0;
    return 0;
}
