/*
 * Stand-in for odbccp32.dll's SQLConfigDataSource (Windows' ODBC installer), for
 * running and testing this project on Linux under Mono. It adds, changes and
 * removes user/system DSNs in unixODBC's odbc.ini files (system: /etc/odbc.ini)
 * through unixODBC's installer library libodbcinst (Debian: libodbcinst2,
 * headers in unixodbc-dev). Debian has no driver setup library for "SQL Server"
 * that unixODBC's own SQLConfigDataSource could hand the request to, so this
 * writes what such a setup library writes: the DSN section with Driver=<driver>
 * and one key per attribute.
 *   gcc -shared -fPIC -o stubs/native/bin/libodbccp32.so stubs/native/odbccp32.c -lodbcinst
 * Strings are narrow (the VB Declare has no Unicode/Auto, so Mono passes UTF-8);
 * lpszAttributes is "key=value\0key=value\0\0".
 */
#include <string.h>
#include <odbcinst.h>

static int config_mode(int req, int *op)
{
    switch (req) {
    case ODBC_ADD_DSN:        *op = 'a'; return ODBC_USER_DSN;
    case ODBC_CONFIG_DSN:     *op = 'c'; return ODBC_USER_DSN;
    case ODBC_REMOVE_DSN:     *op = 'r'; return ODBC_USER_DSN;
    case ODBC_ADD_SYS_DSN:    *op = 'a'; return ODBC_SYSTEM_DSN;
    case ODBC_CONFIG_SYS_DSN: *op = 'c'; return ODBC_SYSTEM_DSN;
    case ODBC_REMOVE_SYS_DSN: *op = 'r'; return ODBC_SYSTEM_DSN;
    }
    return -1;
}

/* Value of key DSN in the attribute list, copied into out. */
static int find_dsn(const char *a, char *out, size_t n)
{
    for (; a && *a; a += strlen(a) + 1)
        if (strncasecmp(a, "DSN=", 4) == 0 && strlen(a + 4) < n) {
            strcpy(out, a + 4);
            return out[0] != 0;
        }
    return 0;
}

static int dsn_exists(const char *dsn)
{
    char buf[4096];
    const char *p;
    /* Section names of odbc.ini (for the current config mode), NUL-separated. */
    int n = SQLGetPrivateProfileString(NULL, NULL, "", buf, sizeof buf, "ODBC.INI");
    for (p = buf; n > 0 && p < buf + n && *p; p += strlen(p) + 1)
        if (strcasecmp(p, dsn) == 0) return 1;
    return 0;
}

/* Signature of odbcinst.h; the VB Declare passes hwnd and fRequest as Int32 (hwnd is ignored). */
BOOL INSTAPI SQLConfigDataSource(HWND hwndParent, WORD fRequest, LPCSTR lpszDriver, LPCSTR lpszAttributes)
{
    char dsn[256], key[256];
    const char *a, *eq;
    int op, ok = 0, mode = config_mode(fRequest, &op);
    (void)hwndParent;

    if (mode < 0) { SQLPostInstallerError(ODBC_ERROR_INVALID_REQUEST_TYPE, "invalid request"); return 0; }
    if (!find_dsn(lpszAttributes, dsn, sizeof dsn)) { SQLPostInstallerError(ODBC_ERROR_INVALID_KEYWORD_VALUE, "no DSN"); return 0; }
    if (!SQLSetConfigMode((UWORD)mode)) return 0;

    if (op == 'r') {
        ok = dsn_exists(dsn) && SQLRemoveDSNFromIni(dsn);
    } else {
        if (op == 'a') ok = lpszDriver && *lpszDriver && SQLWriteDSNToIni(dsn, lpszDriver);
        else ok = dsn_exists(dsn);
        for (a = lpszAttributes; ok && *a; a += strlen(a) + 1) {
            eq = strchr(a, '=');
            if (!eq || eq == a || (size_t)(eq - a) >= sizeof key) { ok = 0; break; }
            memcpy(key, a, eq - a); key[eq - a] = 0;
            if (strcasecmp(key, "DSN") == 0) continue;
            ok = SQLWritePrivateProfileString(dsn, key, eq + 1, "ODBC.INI");
        }
    }
    SQLSetConfigMode(ODBC_BOTH_DSN);
    return ok ? 1 : 0;
}
