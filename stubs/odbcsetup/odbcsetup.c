/*
 * Stand-in for an ODBC driver's setup library (its ConfigDSN), which Debian ships for none of its
 * ODBC drivers. unixODBC's SQLConfigDataSource (libodbcinst, mapped for LanviLix's DSN class as
 * ODBCCP32.DLL) loads the library named as the driver's Setup in odbcinst.ini and calls ConfigDSN.
 * It adds the DSN with the driver and each "key=value" attribute, or removes it, through
 * libodbcinst's own functions, which write the user or system odbc.ini as unixODBC's config
 * mode says.
 */
#include <string.h>
#include <odbcinst.h>

#define DSN_MAX 255

BOOL INSTAPI ConfigDSN(HWND parent, WORD request, LPCSTR driver, LPCSTR attributes)
{
    char dsn[DSN_MAX + 1] = "";
    const char *attribute;
    (void)parent;

    for (attribute = attributes; attribute != NULL && *attribute != '\0'; attribute += strlen(attribute) + 1) {
        if (strncasecmp(attribute, "DSN=", 4) == 0) {
            strncpy(dsn, attribute + 4, DSN_MAX);
            dsn[DSN_MAX] = '\0';
        }
    }
    if (dsn[0] == '\0') return 0;

    if (request == ODBC_REMOVE_DSN) return SQLRemoveDSNFromIni(dsn);
    if (request != ODBC_ADD_DSN && request != ODBC_CONFIG_DSN) return 0;

    if (!SQLWriteDSNToIni(dsn, driver)) return 0;
    for (attribute = attributes; *attribute != '\0'; attribute += strlen(attribute) + 1) {
        char key[256];
        const char *equals = strchr(attribute, '=');
        size_t length = equals != NULL ? (size_t)(equals - attribute) : 0;
        if (length == 0 || length >= sizeof(key) || strncasecmp(attribute, "DSN=", 4) == 0) continue;
        memcpy(key, attribute, length);
        key[length] = '\0';
        if (!SQLWritePrivateProfileString(dsn, key, equals + 1, "odbc.ini")) return 0;
    }
    return 1;
}
