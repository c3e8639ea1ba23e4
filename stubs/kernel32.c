/* Stand-in for the Windows kernel32 profile (ini file) calls that PnDat03 declares:
   GetPrivateProfileStringA, WritePrivateProfileStringA and WritePrivateProfileSectionA.
   Sections and keys match without regard to case, values are trimmed, and a write creates the
   file, the section or the key as needed. Nonzero means success. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

typedef struct { char **line; int count; } Profile;

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = '\0';
    return s;
}

static void load(Profile *p, const char *file)
{
    char buf[4096];
    FILE *f = fopen(file, "r");
    p->line = NULL;
    p->count = 0;
    if (!f) return;
    while (fgets(buf, sizeof buf, f)) {
        p->line = realloc(p->line, (p->count + 1) * sizeof(char *));
        p->line[p->count++] = strdup(trim(buf));
    }
    fclose(f);
}

static void release(Profile *p)
{
    int i;
    for (i = 0; i < p->count; i++) free(p->line[i]);
    free(p->line);
}

static int save(Profile *p, const char *file)
{
    int i;
    FILE *f = fopen(file, "w");
    if (f)
        for (i = 0; i < p->count; i++) fprintf(f, "%s\n", p->line[i]);
    release(p);
    return f != NULL && fclose(f) == 0;
}

static void insert(Profile *p, int at, const char *text)
{
    p->line = realloc(p->line, (p->count + 1) * sizeof(char *));
    memmove(p->line + at + 1, p->line + at, (p->count - at) * sizeof(char *));
    p->line[at] = strdup(text);
    p->count++;
}

static void removeLine(Profile *p, int at)
{
    free(p->line[at]);
    memmove(p->line + at, p->line + at + 1, (p->count - at - 1) * sizeof(char *));
    p->count--;
}

/* The line of the section's header, or -1. */
static int findSection(Profile *p, const char *section)
{
    char name[4096];
    int i;
    for (i = 0; i < p->count; i++) {
        size_t n = strlen(p->line[i]);
        if (n < 2 || p->line[i][0] != '[' || p->line[i][n - 1] != ']') continue;
        snprintf(name, sizeof name, "%.*s", (int)(n - 2), p->line[i] + 1);
        if (strcasecmp(trim(name), section) == 0) return i;
    }
    return -1;
}

/* The line after the section's last line. */
static int sectionEnd(Profile *p, int header)
{
    int i = header + 1;
    while (i < p->count && p->line[i][0] != '[') i++;
    return i;
}

/* The line of the key within the section, or -1; *value points at its trimmed value. */
static int findKey(Profile *p, int header, const char *key, char **value)
{
    char name[4096];
    int i, end = sectionEnd(p, header);
    for (i = header + 1; i < end; i++) {
        char *eq = strchr(p->line[i], '=');
        if (!eq) continue;
        snprintf(name, sizeof name, "%.*s", (int)(eq - p->line[i]), p->line[i]);
        if (strcasecmp(trim(name), key) == 0) {
            *value = trim(eq + 1);
            return i;
        }
    }
    return -1;
}

static int addSection(Profile *p, const char *section)
{
    char text[4096];
    int header = findSection(p, section);
    if (header >= 0) return header;
    snprintf(text, sizeof text, "[%s]", section);
    insert(p, p->count, text);
    return p->count - 1;
}

int GetPrivateProfileStringA(const char *section, const char *key, const char *fallback,
                             char *buffer, int size, const char *file)
{
    Profile p;
    char *value = NULL, text[4096];
    int header;
    load(&p, file);
    header = findSection(&p, section);
    if (header < 0 || findKey(&p, header, key, &value) < 0) value = (char *)fallback;
    snprintf(text, sizeof text, "%s", value ? value : "");
    snprintf(buffer, size, "%s", trim(text));
    release(&p);
    return (int)strlen(buffer);
}

int WritePrivateProfileStringA(const char *section, const char *key, const char *value,
                               const char *file)
{
    Profile p;
    char *old, text[4096];
    int header, at;
    load(&p, file);
    header = addSection(&p, section);
    snprintf(text, sizeof text, "%s=%s", key, value);
    at = findKey(&p, header, key, &old);
    if (at >= 0)
        removeLine(&p, at);
    else
        at = sectionEnd(&p, header);
    insert(&p, at, text);
    return save(&p, file);
}

/* pairs holds "key=value" strings one after another, each ended by a null, the list by another. */
int WritePrivateProfileSectionA(const char *section, const char *pairs, const char *file)
{
    Profile p;
    int header, at;
    load(&p, file);
    header = addSection(&p, section);
    while (sectionEnd(&p, header) > header + 1) removeLine(&p, header + 1);
    for (at = header + 1; *pairs; pairs += strlen(pairs) + 1) insert(&p, at++, pairs);
    return save(&p, file);
}
