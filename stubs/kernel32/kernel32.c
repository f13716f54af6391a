/*
 * Stand-in for the three kernel32 functions RenvoLin calls (INIHelper, ProcessorHelper), so that
 * Mono on Linux can run them. Not the Windows DLL: only these functions, doing the real work on
 * INI files and on this machine's uname and sysconf.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <stdint.h>
#include <unistd.h>
#include <sys/utsname.h>

typedef struct {
    uint16_t wProcessorArchitecture;
    uint16_t wReserved;
    uint32_t dwPageSize;
    void *lpMinimumApplicationAddress;
    void *lpMaximumApplicationAddress;
    uintptr_t dwActiveProcessorMask;
    uint32_t dwNumberOfProcessors;
    uint32_t dwProcessorType;
    uint32_t dwAllocationGranularity;
    uint16_t wProcessorLevel;
    uint16_t wProcessorRevision;
} SYSTEM_INFO;

/* The text of a line without white space at either end, written back into the line. */
static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = 0;
    return s;
}

/* Reads the whole file into lines; returns the count, or -1 when it can't be read. */
static int read_lines(const char *file, char ***lines)
{
    FILE *f = fopen(file, "r");
    char buf[4096];
    int n = 0;
    *lines = NULL;
    if (!f) return -1;
    while (fgets(buf, sizeof buf, f)) {
        buf[strcspn(buf, "\r\n")] = 0;
        *lines = realloc(*lines, sizeof(char *) * (n + 1));
        (*lines)[n++] = strdup(buf);
    }
    fclose(f);
    return n;
}

static void free_lines(char **lines, int n)
{
    while (n > 0) free(lines[--n]);
    free(lines);
}

/* Whether the line opens [section], names compared without case; any section when NULL. */
static int is_section(const char *line, const char *section)
{
    char copy[4096], *t;
    snprintf(copy, sizeof copy, "%s", line);
    t = trim(copy);
    if (*t != '[' || t[strlen(t) - 1] != ']') return 0;
    if (section == NULL) return 1;
    t[strlen(t) - 1] = 0;
    return strcasecmp(trim(t + 1), section) == 0;
}

/* The value when the line is key=value for this key, names compared without case; else NULL. */
static const char *key_value(const char *line, const char *key)
{
    const char *eq = strchr(line, '=');
    char name[4096];
    if (!eq || (size_t)(eq - line) >= sizeof name) return NULL;
    memcpy(name, line, eq - line);
    name[eq - line] = 0;
    if (strcasecmp(trim(name), key) != 0) return NULL;
    eq++;
    while (isspace((unsigned char)*eq)) eq++;
    return eq;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *buffer, int size, const char *file)
{
    char **lines, value[4096];
    int n = read_lines(file, &lines), i, in_section = 0, len;
    const char *found = NULL;
    for (i = 0; i < n && !found; i++) {
        if (is_section(lines[i], NULL)) in_section = is_section(lines[i], section);
        else if (in_section) found = key_value(lines[i], key);
    }
    snprintf(value, sizeof value, "%s", found ? found : (def ? def : ""));
    if (n > 0) free_lines(lines, n);
    if (size <= 0) return 0;
    len = (int)strlen(trim(value));
    if (len > size - 1) len = size - 1;
    memcpy(buffer, trim(value), len);
    buffer[len] = 0;
    return len;
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file)
{
    char **lines;
    int n = read_lines(file, &lines), i, in_section = 0, section_end = -1, key_line = -1;
    FILE *f;
    if (n < 0) n = 0;
    for (i = 0; i < n; i++) {
        if (is_section(lines[i], NULL)) {
            in_section = is_section(lines[i], section);
            if (in_section) section_end = i + 1;
        } else if (in_section) {
            if (key_line < 0 && key_value(lines[i], key)) key_line = i;
            if (*lines[i]) section_end = i + 1;
        }
    }
    f = fopen(file, "w");
    if (!f) {
        free_lines(lines, n);
        return 0;
    }
    for (i = 0; i < n; i++) {
        if (i == key_line) fprintf(f, "%s=%s\n", key, value);
        else fprintf(f, "%s\n", lines[i]);
        if (i + 1 == section_end && key_line < 0) fprintf(f, "%s=%s\n", key, value);
    }
    if (section_end < 0) fprintf(f, "[%s]\n%s=%s\n", section, key, value);
    free_lines(lines, n);
    return fclose(f) == 0;
}

void GetNativeSystemInfo(SYSTEM_INFO *info)
{
    struct utsname u;
    memset(info, 0, sizeof *info);
    info->wProcessorArchitecture = 0xFFFF;
    if (uname(&u) == 0) {
        if (strcmp(u.machine, "x86_64") == 0) info->wProcessorArchitecture = 9;
        else if (strcmp(u.machine, "i386") == 0 || strcmp(u.machine, "i686") == 0) info->wProcessorArchitecture = 0;
        else if (strcmp(u.machine, "ia64") == 0) info->wProcessorArchitecture = 6;
        else if (strcmp(u.machine, "aarch64") == 0) info->wProcessorArchitecture = 12;
    }
    info->dwPageSize = (uint32_t)sysconf(_SC_PAGESIZE);
    info->dwNumberOfProcessors = (uint32_t)sysconf(_SC_NPROCESSORS_ONLN);
}
