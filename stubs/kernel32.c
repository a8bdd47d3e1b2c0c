/* Stand-in for the kernel32.dll calls that the program makes: private profile (INI) files, and a
   process heap for EthernetAddress. */
#include <ctype.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/mman.h>

/* The file's text ("" when it is missing); a backslash in its path is a directory separator. */
static char *read_ini(const char *file, char *path)
{
    FILE *f;
    char *text;
    long n = 0;
    size_t i;

    for (i = 0; file[i] && i < 4095; i++) path[i] = file[i] == '\\' ? '/' : file[i];
    path[i] = 0;
    f = fopen(path, "rb");
    if (f && !fseek(f, 0, SEEK_END)) n = ftell(f), rewind(f);
    text = calloc(n + 1, 1);
    if (f) n = fread(text, 1, n, f), fclose(f);
    return text;
}

static char *trim(char *s)
{
    char *e;

    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* Finds key in [section], names matched without regard to case. Returns the start of the key's
   line and copies its value, with *end after that line; a missing key returns NULL, with *end
   after the section's last line, or NULL when the section is missing too. */
static char *find(char *text, const char *section, const char *key, char **end, char *value)
{
    char line[4096], *start, *next, *s, *eq;
    int in = 0;

    *end = NULL;
    for (start = text; *start; start = next) {
        next = start + strcspn(start, "\n");
        if (*next) next++;
        snprintf(line, sizeof line, "%.*s", (int)(next - start), start);
        s = trim(line);
        if (*s == '[') {
            if (in) return NULL;
            s[strcspn(s, "]")] = 0;
            in = !strcasecmp(trim(s + 1), section);
        } else if (in && (eq = strchr(s, '='))) {
            *eq = 0;
            if (!strcasecmp(trim(s), key)) {
                strcpy(value, trim(eq + 1));
                *end = next;
                return start;
            }
        }
        if (in && *s) *end = next;
    }
    return NULL;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def, char *buffer, int size, const char *file)
{
    char path[4096], value[4096], *end, *text = read_ini(file, path);
    const char *s = find(text, section, key, &end, value) ? value : def ? def : "";
    int n = strlen(s);

    if (n > size - 1) n = size - 1;
    memcpy(buffer, s, n);
    buffer[n] = 0;
    free(text);
    return n;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *string, const char *file)
{
    char path[4096], value[4096], *end, *text = read_ini(file, path);
    char *line = find(text, section, key, &end, value);
    char *stop = line ? line : end ? end : text + strlen(text);
    FILE *f = fopen(path, "wb");

    if (f) {
        fwrite(text, 1, stop - text, f);
        if (stop > text && stop[-1] != '\n') fputs("\r\n", f);
        if (!end) fprintf(f, "[%s]\r\n", section);
        fprintf(f, "%s=%s\r\n", key, string);
        fputs(end ? end : "", f);
        fclose(f);
    }
    free(text);
    return f != NULL;
}

/* The program ran as a 32-bit process and keeps heap pointers in Integers, so blocks come from
   the low 2 GiB (MAP_32BIT), zeroed as mmap gives them, each behind a header with its size. */
int32_t GetProcessHeap(void)
{
    return 1;
}

uint32_t HeapAlloc(int32_t heap, int32_t flags, uint32_t bytes)
{
    size_t *p = mmap(NULL, bytes + 16, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS | MAP_32BIT, -1, 0);

    if (p == MAP_FAILED) return 0;
    *p = bytes + 16;
    return (uint32_t)(uintptr_t)(p + 2);
}

int32_t HeapFree(int32_t heap, int32_t flags, uint32_t memory)
{
    size_t *p = (size_t *)(uintptr_t)memory - 2;

    return munmap(p, *p) == 0;
}

void RtlMoveMemory(void *destination, uint32_t source, uint32_t length)
{
    memmove(destination, (void *)(uintptr_t)source, length);
}
