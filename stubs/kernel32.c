/* Stand-in for the two Win32 kernel32 calls that ReadWriteINI imports, GetPrivateProfileString
 * and WritePrivateProfileString; Mono loads it as libkernel32.so from the program's folder.
 * It reads and writes the INI file it is given: sections and entry names match whatever their
 * case, backslashes in the path are taken as folder separators. Nothing else of kernel32 is here. */
#include <ctype.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

static FILE *open_ini(const char *file, const char *mode)
{
    char *path = strdup(file), *c;
    FILE *f;
    for (c = path; *c; c++)
        if (*c == '\\')
            *c = '/';
    f = fopen(path, mode);
    free(path);
    return f;
}

/* The whole file as a string, or NULL when it cannot be read. */
static char *read_ini(const char *file)
{
    FILE *f = open_ini(file, "rb");
    char *text;
    long n;
    if (!f)
        return NULL;
    fseek(f, 0, SEEK_END);
    n = ftell(f);
    rewind(f);
    text = malloc(n + 1);
    text[fread(text, 1, n, f)] = 0;
    fclose(f);
    return text;
}

static char *trim(char *s)
{
    char *e = s + strlen(s);
    while (isspace((unsigned char)*s))
        s++;
    while (e > s && isspace((unsigned char)e[-1]))
        *--e = 0;
    return s;
}

/* Cuts the next line off *p and returns it trimmed, NULL at the end. */
static char *next_line(char **p)
{
    char *s = *p, *e;
    if (!*s)
        return NULL;
    e = s + strcspn(s, "\n");
    *p = *e ? e + 1 : e;
    *e = 0;
    return trim(s);
}

/* A section header's name, or NULL when the line is none. */
static char *section_name(char *line)
{
    if (*line != '[')
        return NULL;
    line[strcspn(line, "]")] = 0;
    return trim(line + 1);
}

/* Splits "key = value" into its trimmed key and value; NULL when the line has no '='. */
static char *entry_key(char *line, char **value)
{
    char *eq = strchr(line, '=');
    if (!eq)
        return NULL;
    *eq = 0;
    *value = trim(eq + 1);
    return trim(line);
}

/* With a null section, the section names; with a null key, the section's entry names: each
 * ends in a null, and one more null ends the list. A list cut off by the buffer returns
 * size - 2, a value cut off returns size - 1. */
int GetPrivateProfileString(const char *section, const char *key, const char *def,
                            char *buf, int size, const char *file)
{
    char *text = read_ini(file), *p = text, *line, *name, *key_found, *value, *listed;
    char *list = malloc(text ? strlen(text) + 1 : 1);
    const char *result = def ? def : "";
    int in_section = 0, n = 0, len;
    while (text && (line = next_line(&p))) {
        listed = NULL;
        if ((name = section_name(line))) {
            in_section = section && !strcasecmp(name, section);
            if (!section)
                listed = name;
        } else if (in_section && (key_found = entry_key(line, &value))) {
            if (!key)
                listed = key_found;
            else if (!strcasecmp(key_found, key)) {
                result = value;
                break;
            }
        }
        if (listed) {
            strcpy(list + n, listed);
            n += strlen(listed) + 1;
        }
    }
    if (section && key) {
        len = strlen(result);
        if (len > size - 1)
            len = size - 1;
        memcpy(buf, result, len);
        buf[len] = 0;
    } else if (n + 1 <= size) {
        memcpy(buf, list, n);
        buf[n] = 0;
        len = n;
    } else {
        len = size < 2 ? 0 : size - 2;
        memcpy(buf, list, len);
        buf[len] = 0;
        buf[size - 1] = 0;
    }
    free(list);
    free(text);
    return len;
}

/* Sets the value, creating the file, the section or the entry as needed; nonzero on success. */
int WritePrivateProfileString(const char *section, const char *key, const char *value,
                              const char *file)
{
    char *text = read_ini(file), *work, *p, *line, *name, *key_found, *old_value;
    size_t at, end, start;
    int in_section = 0, found_section = 0, written = 0;
    FILE *f;
    if (!text)
        text = strdup("");
    /* The lines are cut up in a copy, so that offsets in it stand for the same text. */
    work = strdup(text);
    p = work;
    at = end = strlen(text);
    while ((start = p - work, line = next_line(&p))) {
        if ((name = section_name(line))) {
            if (found_section)
                break;
            in_section = found_section = !strcasecmp(name, section);
            if (in_section)
                at = end = p - work;
        } else if (in_section && *line) {
            at = end = p - work;
            if ((key_found = entry_key(line, &old_value)) && !strcasecmp(key_found, key)) {
                at = start;
                break;
            }
        }
    }
    f = open_ini(file, "wb");
    if (f) {
        fwrite(text, 1, at, f);
        if (at > 0 && text[at - 1] != '\n')
            fputs("\r\n", f);
        if (!found_section)
            fprintf(f, "[%s]\r\n", section);
        fprintf(f, "%s=%s\r\n", key, value);
        fputs(text + end, f);
        written = fclose(f) == 0;
    }
    free(work);
    free(text);
    return written;
}
