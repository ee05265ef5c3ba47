/* Stand-in for the Windows ODBC text driver "Microsoft Text Driver (*.txt; *.csv)", which can't
 * be had off Windows. unixODBC loads it through stubs/odbcinst.ini. Dbq= names the folder; a
 * query's bracketed name, as in SELECT * FROM [points.csv], is a CSV file in it. The file's first
 * line names the columns and each further line is a row; an empty field is NULL. A column whose
 * values are all whole numbers is an integer column, all numbers a double one, else text. */
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sql.h>
#include <sqlext.h>

typedef struct { char state[6]; char message[300]; } Handle;
typedef struct { Handle h; char folder[4096]; } Connection;
typedef struct {
    Handle h;
    Connection *connection;
    char *text, **cells; /* cells[row * columns + column]; row 0 holds the names */
    SQLSMALLINT *types;
    int columns, rows, row, lastColumn;
    size_t offset;
} Statement;

static SQLRETURN fail(void *handle, const char *state, const char *message, const char *what)
{
    Handle *h = handle;
    strcpy(h->state, state);
    snprintf(h->message, sizeof h->message, "[textodbc] %s%s", message, what);
    return SQL_ERROR;
}

static void closeTable(Statement *s)
{
    free(s->text);
    free(s->cells);
    free(s->types);
    s->text = NULL, s->cells = NULL, s->types = NULL;
    s->columns = s->rows = s->row = 0;
}

/* Copies a string to an ODBC output buffer, cut to fit, and gives its whole length. */
static void putString(const char *value, SQLPOINTER buffer, SQLSMALLINT size, SQLSMALLINT *length)
{
    if (buffer && size > 0) {
        snprintf(buffer, size, "%s", value);
    }
    if (length) {
        *length = strlen(value);
    }
}

SQLRETURN SQL_API SQLAllocHandle(SQLSMALLINT type, SQLHANDLE input, SQLHANDLE *output)
{
    *output = calloc(1, type == SQL_HANDLE_DBC ? sizeof(Connection)
                        : type == SQL_HANDLE_STMT ? sizeof(Statement) : sizeof(Handle));
    if (type == SQL_HANDLE_STMT) {
        ((Statement *)*output)->connection = input;
    }
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLFreeHandle(SQLSMALLINT type, SQLHANDLE handle)
{
    if (type == SQL_HANDLE_STMT) {
        closeTable(handle);
    }
    free(handle);
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLDriverConnect(SQLHDBC dbc, SQLHWND window, SQLCHAR *in, SQLSMALLINT inLength,
                                   SQLCHAR *out, SQLSMALLINT outSize, SQLSMALLINT *outLength,
                                   SQLUSMALLINT completion)
{
    Connection *c = dbc;
    char text[4096];
    snprintf(text, sizeof text, "%.*s", inLength == SQL_NTS ? (int)strlen((char *)in) : inLength, in);
    if (out) {
        putString(text, out, outSize, outLength);
    }
    for (char *p = strtok(text, ";"); p; p = strtok(NULL, ";")) {
        if (strncasecmp(p, "dbq=", 4) == 0) {
            snprintf(c->folder, sizeof c->folder, "%s", p + 4);
        }
    }
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLDisconnect(SQLHDBC dbc)
{
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLExecDirect(SQLHSTMT stmt, SQLCHAR *sql, SQLINTEGER length)
{
    Statement *s = stmt;
    char query[4096], path[8192];
    snprintf(query, sizeof query, "%.*s", length == SQL_NTS ? (int)strlen((char *)sql) : length, sql);
    s->h.state[0] = 0;
    char *open = strchr(query, '['), *close = strrchr(query, ']');
    if (!open || close < open) {
        return fail(s, "42000", "a file name in brackets is needed: ", query);
    }
    *close = 0;
    snprintf(path, sizeof path, "%s%s%s", s->connection->folder, *s->connection->folder ? "/" : "", open + 1);
    FILE *file = fopen(path, "rb");
    if (!file) {
        return fail(s, "42S02", "cannot open the file ", path);
    }
    closeTable(s);
    char chunk[65536];
    size_t size = 0;
    s->text = malloc(1);
    for (size_t n; (n = fread(chunk, 1, sizeof chunk, file)) > 0; size += n) {
        s->text = realloc(s->text, size + n + 1);
        memcpy(s->text + size, chunk, n);
    }
    s->text[size] = 0;
    fclose(file);

    /* Fields are cut in place: a quoted field drops its quotes and "" stands for one quote. */
    int lines = 0;
    for (char *p = s->text; *p; p++) lines += *p == '\n' || *p == '\r';
    char *p = s->text;
    for (int line = 0; *p; line++) {
        while (*p == '\n' || *p == '\r') p++;
        if (!*p) break;
        if (line > 0) {
            memset(s->cells + line * s->columns, 0, s->columns * sizeof *s->cells);
        }
        for (int column = 0;; column++) {
            char *start = p, *w = p;
            if (*p == '"') {
                for (p++; *p && !(*p == '"' && p[1] != '"'); p++) {
                    *w++ = *p == '"' ? *++p : *p;
                }
                p += *p == '"';
            }
            while (*p && *p != ',' && *p != '\n' && *p != '\r') *w++ = *p++;
            char separator = *p;
            p += separator != 0;
            *w = 0;
            if (line == 0) {
                s->cells = realloc(s->cells, (column + 1) * sizeof *s->cells * (lines + 2));
                s->columns = column + 1;
                s->cells[column] = start;
            } else if (column < s->columns) {
                s->cells[line * s->columns + column] = w == start ? NULL : start;
            }
            if (separator != ',') break;
        }
        s->rows = line;
    }
    if (s->columns == 0) {
        return fail(s, "42000", "no column names in ", path);
    }

    s->types = calloc(s->columns, sizeof *s->types);
    for (int column = 0; column < s->columns; column++) {
        int whole = 1, number = 1, any = 0;
        for (int row = 1; row <= s->rows; row++) {
            char *value = s->cells[row * s->columns + column], *end;
            if (!value) continue;
            any = 1;
            long n = strtol(value, &end, 10);
            whole &= !*end && n >= INT_MIN && n <= INT_MAX;
            strtod(value, &end);
            number &= !*end;
        }
        s->types[column] = !any ? SQL_VARCHAR : whole ? SQL_INTEGER : number ? SQL_DOUBLE : SQL_VARCHAR;
    }
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLNumResultCols(SQLHSTMT stmt, SQLSMALLINT *count)
{
    *count = ((Statement *)stmt)->columns;
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLColAttribute(SQLHSTMT stmt, SQLUSMALLINT column, SQLUSMALLINT field,
                                  SQLPOINTER text, SQLSMALLINT size, SQLSMALLINT *length, SQLLEN *number)
{
    Statement *s = stmt;
    if (field == SQL_DESC_NAME) {
        putString(s->cells[column - 1], text, size, length);
        return SQL_SUCCESS;
    }
    if (field == SQL_DESC_UNSIGNED) {
        *number = SQL_FALSE;
    } else if (field == SQL_DESC_CONCISE_TYPE) {
        *number = s->types[column - 1];
    } else {
        return fail(s, "HY091", "descriptor field not supported", "");
    }
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLFetch(SQLHSTMT stmt)
{
    Statement *s = stmt;
    s->lastColumn = 0;
    return s->row < s->rows ? (s->row++, SQL_SUCCESS) : SQL_NO_DATA;
}

SQLRETURN SQL_API SQLGetData(SQLHSTMT stmt, SQLUSMALLINT column, SQLSMALLINT type,
                             SQLPOINTER buffer, SQLLEN size, SQLLEN *length)
{
    Statement *s = stmt;
    char *value = s->cells[s->row * s->columns + column - 1];
    if (column != s->lastColumn) {
        s->lastColumn = column;
        s->offset = 0;
    }
    if (!value) {
        *length = SQL_NULL_DATA;
        return SQL_SUCCESS;
    }
    switch (type) {
    case SQL_C_SLONG:
        *(SQLINTEGER *)buffer = atol(value);
        *length = sizeof(SQLINTEGER);
        return SQL_SUCCESS;
    case SQL_C_DOUBLE:
        *(SQLDOUBLE *)buffer = strtod(value, NULL);
        *length = sizeof(SQLDOUBLE);
        return SQL_SUCCESS;
    }
    /* Text goes out as bytes or, for SQL_C_WCHAR, as UTF-16 read from UTF-8, in as many calls as
     * the buffer needs. */
    size_t count = strlen(value), unit = 1;
    const char *from = value;
    SQLWCHAR *wide = NULL;
    if (type == SQL_C_WCHAR) {
        unit = sizeof(SQLWCHAR);
        from = (char *)(wide = malloc((count + 1) * sizeof(SQLWCHAR)));
        count = 0;
        for (unsigned char *u = (unsigned char *)value; *u; u++) {
            int more = *u >= 0xF0 ? 3 : *u >= 0xE0 ? 2 : *u >= 0xC0 ? 1 : 0;
            unsigned long code = *u & (0x7F >> more);
            for (; more > 0 && (u[1] & 0xC0) == 0x80; more--) code = code << 6 | (*++u & 0x3F);
            if (code > 0xFFFF) {
                wide[count++] = 0xD800 + ((code - 0x10000) >> 10);
                code = 0xDC00 + (code & 0x3FF);
            }
            wide[count++] = code;
        }
    }
    size_t left = count - s->offset, room = size > 0 ? size / unit - 1 : 0, taken = left < room ? left : room;
    SQLRETURN result = s->offset > 0 && left == 0 ? SQL_NO_DATA : taken < left ? SQL_SUCCESS_WITH_INFO : SQL_SUCCESS;
    if (size > 0) {
        memcpy(buffer, from + s->offset * unit, taken * unit);
        memset((char *)buffer + taken * unit, 0, unit);
    }
    *length = left * unit;
    s->offset += taken;
    free(wide);
    if (result == SQL_SUCCESS_WITH_INFO) {
        fail(s, "01004", "string data, right truncated", "");
    }
    return result;
}

SQLRETURN SQL_API SQLMoreResults(SQLHSTMT stmt)
{
    return SQL_NO_DATA;
}

SQLRETURN SQL_API SQLFreeStmt(SQLHSTMT stmt, SQLUSMALLINT option)
{
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLGetDiagRec(SQLSMALLINT type, SQLHANDLE handle, SQLSMALLINT record, SQLCHAR *state,
                                SQLINTEGER *native, SQLCHAR *message, SQLSMALLINT size, SQLSMALLINT *length)
{
    Handle *h = handle;
    if (record != 1 || !h->state[0]) {
        return SQL_NO_DATA;
    }
    strcpy((char *)state, h->state);
    *native = 0;
    putString(h->message, message, size, length);
    return SQL_SUCCESS;
}

SQLRETURN SQL_API SQLGetInfo(SQLHDBC dbc, SQLUSMALLINT type, SQLPOINTER value, SQLSMALLINT size, SQLSMALLINT *length)
{
    if (type == SQL_DRIVER_ODBC_VER) {
        putString("03.00", value, size, length);
        return SQL_SUCCESS;
    }
    return fail(dbc, "HYC00", "information type not supported", "");
}

/* unixODBC reads a driver's diagnostics only when it has both SQLGetDiagRec and SQLGetDiagField. */
SQLRETURN SQL_API SQLGetDiagField(SQLSMALLINT type, SQLHANDLE handle, SQLSMALLINT record, SQLSMALLINT field,
                                  SQLPOINTER value, SQLSMALLINT size, SQLSMALLINT *length)
{
    if (field != SQL_DIAG_NUMBER) {
        return SQL_ERROR;
    }
    *(SQLINTEGER *)value = ((Handle *)handle)->state[0] != 0;
    return SQL_SUCCESS;
}
