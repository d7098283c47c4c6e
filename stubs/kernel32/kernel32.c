/*
 * Stand-in for Windows' kernel32.dll, for LanviLix under Mono on Linux: only the two INI file
 * functions that RequestFlow declares, GetPrivateProfileStringA and GetPrivateProfileSection.
 * LanviLix.dll.config maps them here with <dllmap>/<dllentry>.
 *
 * A '\' in the file name is read as '/'; section and key names match without regard to case;
 * keys and values are trimmed; lines starting with ';' or '#' are comments.
 */
#include <ctype.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

static char *trim(char *s)
{
    char *end;
    while (isspace((unsigned char)*s)) s++;
    end = s + strlen(s);
    while (end > s && isspace((unsigned char)end[-1])) *--end = '\0';
    return s;
}

static FILE *open_ini(const char *file_name)
{
    char path[4096];
    size_t i;
    if (file_name == NULL) return NULL;
    for (i = 0; file_name[i] != '\0' && i < sizeof(path) - 1; i++)
        path[i] = file_name[i] == '\\' ? '/' : file_name[i];
    path[i] = '\0';
    return fopen(path, "r");
}

/* Reads the next "key=value" line of the section whose name is given; returns 0 at its end. */
static int next_entry(FILE *file, const char *section, int *in_section, char **key, char **value)
{
    static char line[8192];
    while (fgets(line, sizeof(line), file) != NULL) {
        char *text = trim(line);
        char *equals;
        if (*text == '[') {
            char *close = strchr(text, ']');
            if (close != NULL) *close = '\0';
            *in_section = strcasecmp(trim(text + 1), section) == 0;
            continue;
        }
        if (!*in_section || *text == ';' || *text == '#' || (equals = strchr(text, '=')) == NULL)
            continue;
        *equals = '\0';
        *key = trim(text);
        *value = trim(equals + 1);
        return 1;
    }
    return 0;
}

/* Copies at most size - 1 characters and a terminating null; returns the count copied. */
static unsigned int copy_out(char *buffer, unsigned int size, const char *text)
{
    size_t count = strlen(text);
    if (size == 0) return 0;
    if (count > size - 1) count = size - 1;
    memcpy(buffer, text, count);
    buffer[count] = '\0';
    return (unsigned int)count;
}

unsigned int GetPrivateProfileStringA(const char *section, const char *key_name, const char *default_value,
                                      char *returned, unsigned int size, const char *file_name)
{
    FILE *file = open_ini(file_name);
    int in_section = 0;
    char *key, *value;
    unsigned int count;
    if (file != NULL && section != NULL && key_name != NULL) {
        while (next_entry(file, section, &in_section, &key, &value)) {
            if (strcasecmp(key, key_name) == 0) {
                count = copy_out(returned, size, value);
                fclose(file);
                return count;
            }
        }
    }
    if (file != NULL) fclose(file);
    return copy_out(returned, size, default_value != NULL ? default_value : "");
}

/* Fills "key=value\0...key=value\0\0"; returns the count of characters before the last null. */
unsigned int GetPrivateProfileSection(const char *section, char *returned, unsigned int size, const char *file_name)
{
    FILE *file = open_ini(file_name);
    int in_section = 0;
    char *key, *value;
    size_t used = 0, length;
    if (size < 2) return 0;
    if (file != NULL && section != NULL) {
        while (next_entry(file, section, &in_section, &key, &value)) {
            length = strlen(key) + 1 + strlen(value);
            if (used + length + 2 > size) break;
            sprintf(returned + used, "%s=%s", key, value);
            used += length + 1;
        }
        fclose(file);
    }
    returned[used] = '\0';
    if (used == 0) returned[1] = '\0';
    return (unsigned int)used;
}
