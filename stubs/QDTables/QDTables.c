/*
 * Stand-in for StdCall_QDTables.dll (native table maths), the Windows library that
 * 006_ThermCal/src/QDTablesDLL.vb calls through DllImport. Built with gcc into
 * libStdCall_QDTables.so beside ThermCal.exe (see QDTables.targets); Mono finds it there under
 * the DLL's name. Written from the callers in this repository only.
 *
 * Every function returns a short: a negative value is one of the error codes QDTablesDLL.vb's
 * HandleError names, NewCalTable/NewMRCalTable return a handle (1, 2, 3, ...) otherwise.
 *
 * 1D table ("cal table"): points (x = resistance, y = temperature). Lookups run in linearized
 * coordinates u = Fx(R), w = Fy(T), where Fx and Fy are set by SetLinearizationCodes
 * (0 Linear, 1 Inverse, 2 Log_e, 3 Sqrt, 4 Log_10): points are sorted by u, points with equal u
 * are averaged, and w is interpolated linearly between neighbours; beyond the ends the end
 * segment is continued. ExtrapolateCalTable(maxT, minT) adds a point at each end whose
 * temperature range does not reach the limit, on the end segment's straight line.
 *
 * 2D table ("MR cal table", magnetoresistance correction): points (temperature T, field B,
 * correction c). SetLinearizationCodes sets the temperature code (first) and the field code
 * (second); c is used as it is. The table is even in field: |B| is used. Points are grouped into
 * field rows (points whose linearized field lies within 1% of the table's field span of the
 * row's first point); a lookup interpolates c along temperature within each row, then between
 * rows along field, continuing end segments beyond the ends. GetCorrectedTemperature returns
 * T * (1 + c(T, |B|)). ExtrapolateMRCalTable(maxT, minT, maxB, minB) extends every row to the
 * temperature limits and adds a row at each field limit the rows don't reach.
 *
 * Table strings (GetCalTableStr, GetMRCalTableStr):
 *   1D: "<points>,<x code>,<y code>,#0<R1>,<T1>,<R2>,<T2>,...;"  -- ThermCal writes
 *       "Table 0 " & this as a CFG line, which QDTablesDLL.Table(cfgFile) reads back.
 *   2D: "Table2D 0 <points>,<T code>,<B code>,#0<T1>,<B1>,<c1>,...;"
 * Numbers are written with '.' and the fewest digits that read back as the same float.
 *
 * Files (WriteCalTableToFile, WriteMRCalTableToFile) are .tab files in the layout of
 * 006's QDTable class ([Header] with INFO,<key>:<value> lines, then [Data]); a 1D file loads
 * with New QDTable(path). The "database" is a folder of such files named by table ID:
 * $QDTABLES_DB, or $HOME/.qdtables without it; <ID>.tab holds a 1D table and <ID>-2D.tab a 2D
 * table, the names ThermCal gives its own output files. A table's ID is the ID given to
 * SetCalTableID, or the thermometer serial number when that ID is empty.
 *
 * Module RAM and SROM writes need the CAN bus; here they check the table and node number
 * (1..127) and succeed. When $QDTABLES_LOG names a file, each of them appends one line to it.
 */

#define _GNU_SOURCE
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <math.h>
#include <errno.h>
#include <locale.h>
#include <pthread.h>
#include <unistd.h>
#include <sys/stat.h>
#include <sys/types.h>

#define EXPORT __attribute__((visibility("default")))

/* Error codes, as QDTablesDLL.DLLCOM.TQDTableDllErrors. */
enum {
    NO_ERROR = 0,
    TOO_MANY_HANDLES = -1,
    INVALID_HANDLE = -2,      /* handle in range but never given out */
    TOO_MANY_POINTS = -3,
    INVALID_INDEX = -4,       /* used for: table has no ID to store it under */
    NOT_A_HANDLE = -5,        /* out of range, or a 1D handle given to a 2D function (or back) */
    INVALID_LIN_CODE = -6,
    TABLE_GEN_ERROR = -7,     /* a point the codes can't take, NaN input, no line to extrapolate on */
    FILEIO_ERROR = -8,
    DB_DLL_ERROR = -9,
    DB_CONNECTION_ERROR = -10, /* database folder missing or not writable */
    TOO_FEW_POINTS = -11,
    TRUNCATED_STRING = -12,   /* a returned string did not fit the caller's buffer */
    TABLE_NOT_FOUND = -13,
    END_OF_LIST_FOUND = -14,
    WRONG_TABLE_TYPE = -15,   /* database holds that ID as the other kind of table */
    GEN_NODE_ERROR = -101     /* module write to a node outside 1..127 */
};

#define MAX_TABLES 4096       /* handles 1..4095; the callers never free a table */
#define MAX_POINTS 2000
#define TEXT_MAX 256          /* serial number, ID, comment: longer text is cut (TRUNCATED_STRING) */

enum { KIND_1D = 1, KIND_2D = 2 };

typedef struct {
    float x, y, z;            /* 1D: x = resistance, y = temperature; 2D: x = T, y = B, z = correction */
} Point;

typedef struct {
    int kind;
    int xcode, ycode;
    char serial[TEXT_MAX], id[TEXT_MAX], comment[TEXT_MAX];
    Point *pts;
    int n, cap;
} Table;

static Table *tables[MAX_TABLES];
static int next_handle = 1;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static locale_t c_locale;
static locale_t saved_locale;

/* Every entry point runs between enter() and leave(): one call at a time, numbers in the C
 * locale whatever locale the host process chose. */
static void enter(void)
{
    pthread_mutex_lock(&lock);
    if (!c_locale)
        c_locale = newlocale(LC_ALL_MASK, "C", (locale_t)0);
    saved_locale = uselocale(c_locale);
}

static short leave(short rc)
{
    uselocale(saved_locale);
    pthread_mutex_unlock(&lock);
    return rc;
}

/* ---------------------------------------------------------------- tables and handles */

static int new_table(int kind)
{
    Table *t;
    if (next_handle >= MAX_TABLES)
        return TOO_MANY_HANDLES;
    t = calloc(1, sizeof *t);
    if (!t)
        return TOO_MANY_HANDLES;
    t->kind = kind;
    t->xcode = 0;
    t->ycode = 0;
    tables[next_handle] = t;
    return next_handle++;
}

/* kind 0 accepts either kind. */
static Table *get_table(short handle, int kind, int *err)
{
    if (handle < 0 || handle >= MAX_TABLES) {
        *err = NOT_A_HANDLE;
        return NULL;
    }
    if (!tables[handle]) {
        *err = INVALID_HANDLE;
        return NULL;
    }
    if (kind && tables[handle]->kind != kind) {
        *err = NOT_A_HANDLE;
        return NULL;
    }
    *err = NO_ERROR;
    return tables[handle];
}

static int add_point(Table *t, float x, float y, float z)
{
    if (!isfinite(x) || !isfinite(y) || !isfinite(z))
        return TABLE_GEN_ERROR;
    if (t->n >= MAX_POINTS)
        return TOO_MANY_POINTS;
    if (t->n == t->cap) {
        int cap = t->cap ? t->cap * 2 : 32;
        Point *p = realloc(t->pts, cap * sizeof *p);
        if (!p)
            return TOO_MANY_POINTS;
        t->pts = p;
        t->cap = cap;
    }
    t->pts[t->n].x = x;
    t->pts[t->n].y = y;
    t->pts[t->n].z = z;
    t->n++;
    return NO_ERROR;
}

/* Copies text into a TEXT_MAX field; 1 if it had to be cut. A null pointer is "". Line breaks
 * become spaces, since the text goes into one-line file entries. */
static int set_text(char *dst, const char *src)
{
    size_t i = 0;
    if (!src)
        src = "";
    for (; src[i] && i < TEXT_MAX - 1; i++)
        dst[i] = (src[i] == '\r' || src[i] == '\n') ? ' ' : src[i];
    dst[i] = '\0';
    return src[i] != '\0';
}

static const char *table_id(const Table *t)
{
    return t->id[0] ? t->id : t->serial;
}

/* Copies s into the caller's buffer of len bytes, always ending in a null. */
static int copy_out(unsigned char *buf, short len, const char *s)
{
    size_t n = strlen(s);
    if (!buf || len <= 0)
        return TRUNCATED_STRING;
    if (n > (size_t)(len - 1)) {
        memcpy(buf, s, len - 1);
        buf[len - 1] = 0;
        return TRUNCATED_STRING;
    }
    memcpy(buf, s, n + 1);
    return NO_ERROR;
}

/* ---------------------------------------------------------------- linearization */

static int valid_code(int code)
{
    return code >= 0 && code <= 4;
}

/* Linearized value of v under code; 0 if v is outside the function's domain. */
static int lin(int code, double v, double *out)
{
    switch (code) {
    case 0: *out = v; break;
    case 1: if (v == 0) return 0; *out = 1.0 / v; break;
    case 2: if (v <= 0) return 0; *out = log(v); break;
    case 3: if (v < 0) return 0; *out = sqrt(v); break;
    case 4: if (v <= 0) return 0; *out = log10(v); break;
    default: return 0;
    }
    return isfinite(*out);
}

/* Inverse of lin. */
static int unlin(int code, double u, double *out)
{
    switch (code) {
    case 0: *out = u; break;
    case 1: if (u == 0) return 0; *out = 1.0 / u; break;
    case 2: *out = exp(u); break;
    case 3: if (u < 0) return 0; *out = u * u; break;
    case 4: *out = pow(10.0, u); break;
    default: return 0;
    }
    return isfinite(*out);
}

/* ---------------------------------------------------------------- 1D curves */

typedef struct {
    double u, w;
} Pair;

static int cmp_pair(const void *a, const void *b)
{
    double d = ((const Pair *)a)->u - ((const Pair *)b)->u;
    return d < 0 ? -1 : d > 0 ? 1 : 0;
}

/* Sorts by u and averages the w of equal u; returns the new count. */
static int merge_curve(Pair *c, int n)
{
    int i, m = 0;
    qsort(c, n, sizeof *c, cmp_pair);
    for (i = 0; i < n;) {
        int j = i, k;
        double sum = 0;
        while (j < n && c[j].u == c[i].u)
            sum += c[j++].w;
        k = j - i;
        c[m].u = c[i].u;
        c[m].w = sum / k;
        m++;
        i = j;
    }
    return m;
}

/* Piecewise-linear w(u) on a merged curve, end segments continued beyond the ends. */
static double interp(const Pair *c, int n, double u)
{
    int lo, hi;
    if (n == 1)
        return c[0].w;
    if (u <= c[0].u) {
        lo = 0;
    } else if (u >= c[n - 1].u) {
        lo = n - 2;
    } else {
        lo = 0;
        hi = n - 1;
        while (hi - lo > 1) {
            int mid = (lo + hi) / 2;
            if (c[mid].u <= u)
                lo = mid;
            else
                hi = mid;
        }
    }
    return c[lo].w + (u - c[lo].u) * (c[lo + 1].w - c[lo].w) / (c[lo + 1].u - c[lo].u);
}

/* The 1D table as a merged curve in linearized coordinates; *curve is malloc'd. */
static int curve_1d(const Table *t, Pair **curve, int *n)
{
    int i;
    Pair *c;
    if (t->n == 0)
        return TOO_FEW_POINTS;
    c = malloc(t->n * sizeof *c);
    if (!c)
        return TABLE_GEN_ERROR;
    for (i = 0; i < t->n; i++) {
        if (!lin(t->xcode, t->pts[i].x, &c[i].u) || !lin(t->ycode, t->pts[i].y, &c[i].w)) {
            free(c);
            return TABLE_GEN_ERROR;
        }
    }
    *n = merge_curve(c, t->n);
    if (*n < 2) {
        free(c);
        return TOO_FEW_POINTS;
    }
    *curve = c;
    return NO_ERROR;
}

/* Adds to the 1D table the point where the line through the curve's end point e and its
 * neighbour nb reaches temperature T (linearized W). Fails if that point would not lie beyond e. */
static int extend_1d(Table *t, const Pair *e, const Pair *nb, float T, double W, int at_start)
{
    double slope = (e->w - nb->w) / (e->u - nb->u), u, x;
    if (slope == 0 || !isfinite(slope))
        return TABLE_GEN_ERROR;
    u = e->u + (W - e->w) / slope;
    if (at_start ? !(u < e->u) : !(u > e->u))
        return TABLE_GEN_ERROR;
    if (!unlin(t->xcode, u, &x) || !isfinite((float)x))
        return TABLE_GEN_ERROR;
    return add_point(t, (float)x, T, 0);
}

/* ---------------------------------------------------------------- 2D rows */

typedef struct {
    double v;                 /* mean linearized |field| of the row */
    float field;              /* |field| of the row's first point */
    Pair *c;                  /* (u = linearized T, w = correction), merged */
    int n;
} Row;

typedef struct {
    double u, v, c;
    float field;
} Pt3;

static int cmp_pt3(const void *a, const void *b)
{
    double d = ((const Pt3 *)a)->v - ((const Pt3 *)b)->v;
    return d < 0 ? -1 : d > 0 ? 1 : 0;
}

static void free_rows(Row *rows, int nrows)
{
    int i;
    if (!rows)
        return;
    for (i = 0; i < nrows; i++)
        free(rows[i].c);
    free(rows);
}

/* Groups the 2D table's points into field rows, sorted by field. *tol gets the grouping width. */
static int rows_2d(const Table *t, Row **out, int *nrows, double *tol)
{
    Pt3 *p;
    Row *rows;
    int i, nr = 0;
    if (t->n == 0)
        return TOO_FEW_POINTS;
    p = malloc(t->n * sizeof *p);
    rows = calloc(t->n, sizeof *rows);
    if (!p || !rows) {
        free(p);
        free(rows);
        return TABLE_GEN_ERROR;
    }
    for (i = 0; i < t->n; i++) {
        p[i].field = fabsf(t->pts[i].y);
        p[i].c = t->pts[i].z;
        if (!lin(t->xcode, t->pts[i].x, &p[i].u) || !lin(t->ycode, p[i].field, &p[i].v)) {
            free(p);
            free(rows);
            return TABLE_GEN_ERROR;
        }
    }
    qsort(p, t->n, sizeof *p, cmp_pt3);
    *tol = 0.01 * (p[t->n - 1].v - p[0].v);
    for (i = 0; i < t->n;) {
        int j = i, k;
        double sum = 0;
        while (j < t->n && p[j].v - p[i].v <= *tol)
            j++;
        rows[nr].c = malloc((j - i) * sizeof(Pair));
        if (!rows[nr].c) {
            free(p);
            free_rows(rows, nr);
            return TABLE_GEN_ERROR;
        }
        for (k = i; k < j; k++) {
            sum += p[k].v;
            rows[nr].c[k - i].u = p[k].u;
            rows[nr].c[k - i].w = p[k].c;
        }
        rows[nr].v = sum / (j - i);
        rows[nr].field = p[i].field;
        rows[nr].n = merge_curve(rows[nr].c, j - i);
        nr++;
        i = j;
    }
    free(p);
    *out = rows;
    *nrows = nr;
    return NO_ERROR;
}

/* Correction at linearized temperature u and linearized field v. */
static double correction(const Row *rows, int nrows, double u, double v)
{
    Pair across[MAX_POINTS];
    int i;
    for (i = 0; i < nrows; i++) {
        across[i].u = rows[i].v;
        across[i].w = interp(rows[i].c, rows[i].n, u);
    }
    return interp(across, nrows, v);
}

/* ---------------------------------------------------------------- text out */

/* Shortest decimal form that reads back as the same float. */
static void fmt_num(char *buf, size_t size, float f)
{
    int prec;
    for (prec = 6; prec <= 9; prec++) {
        snprintf(buf, size, "%.*g", prec, (double)f);
        if (strtof(buf, NULL) == f)
            return;
    }
}

typedef struct {
    char *s;
    size_t len, cap;
} Str;

static void str_add(Str *b, const char *text)
{
    size_t n = strlen(text);
    if (b->len + n + 1 > b->cap) {
        size_t cap = (b->len + n + 1) * 2;
        char *s = realloc(b->s, cap);
        if (!s)
            return;
        b->s = s;
        b->cap = cap;
    }
    memcpy(b->s + b->len, text, n + 1);
    b->len += n;
}

static void str_num(Str *b, float f)
{
    char num[40];
    fmt_num(num, sizeof num, f);
    str_add(b, num);
}

static int cmp_point_1d(const void *a, const void *b)
{
    const Point *p = a, *q = b;
    if (p->x != q->x)
        return p->x < q->x ? -1 : 1;
    return p->y < q->y ? -1 : p->y > q->y;
}

static int cmp_point_2d(const void *a, const void *b)
{
    const Point *p = a, *q = b;
    if (fabsf(p->y) != fabsf(q->y))
        return fabsf(p->y) < fabsf(q->y) ? -1 : 1;
    if (p->x != q->x)
        return p->x < q->x ? -1 : 1;
    return p->z < q->z ? -1 : p->z > q->z;
}

/* Points in output order: 1D by resistance, 2D by |field| then temperature. */
static void sort_points(Table *t)
{
    qsort(t->pts, t->n, sizeof(Point), t->kind == KIND_1D ? cmp_point_1d : cmp_point_2d);
}

static void table_string(Table *t, Str *b)
{
    char head[64];
    int i;
    sort_points(t);
    snprintf(head, sizeof head, "%s%d,%d,%d,#0", t->kind == KIND_2D ? "Table2D 0 " : "",
             t->n, t->xcode, t->ycode);
    str_add(b, head);
    for (i = 0; i < t->n; i++) {
        if (i)
            str_add(b, ",");
        str_num(b, t->pts[i].x);
        str_add(b, ",");
        str_num(b, t->pts[i].y);
        if (t->kind == KIND_2D) {
            str_add(b, ",");
            str_num(b, t->pts[i].z);
        }
    }
    str_add(b, ";");
}

/* The .tab file text. The 1D layout is that of 006's QDTable.SaveTabFile. */
static void tab_text(Table *t, Str *b)
{
    char line[TEXT_MAX + 64];
    int i;
    sort_points(t);
    str_add(b, "[Header]\nTITLE,\nBYAPP,StdCall_QDTables stand-in\n");
    snprintf(line, sizeof line, "INFO,TableID:%s\n", table_id(t));
    str_add(b, line);
    str_add(b, t->kind == KIND_2D ? "INFO,Table_Type:2D\n" : "INFO,Table_Type:1D\n");
    snprintf(line, sizeof line, "INFO,Thermometer_Serial_Number:%s\n", t->serial);
    str_add(b, line);
    snprintf(line, sizeof line, "INFO,Table_Comment:%s\n", t->comment);
    str_add(b, line);
    if (t->kind == KIND_1D) {
        snprintf(line, sizeof line,
                 "INFO,Input_Data_Interpolation:%d\nINFO,Output_Data_Interpolation:%d\n"
                 "INFO,Input_Data_Label:Resistance (Ohms)\nINFO,Output_Data_Label:Temperature (K)\n"
                 "DATATYPE, DATA, 1, 2\nRECORDS, ALL_RECORDS\n[Data]\n"
                 "Resistance (Ohms),Temperature (K)\n", t->xcode, t->ycode);
    } else {
        snprintf(line, sizeof line,
                 "INFO,Temperature_Data_Interpolation:%d\nINFO,Field_Data_Interpolation:%d\n"
                 "DATATYPE, DATA, 1, 2, 3\nRECORDS, ALL_RECORDS\n[Data]\n"
                 "Temperature (K),Field (Oe),Correction\n", t->xcode, t->ycode);
    }
    str_add(b, line);
    for (i = 0; i < t->n; i++) {
        str_add(b, "  ");
        str_num(b, t->pts[i].x);
        str_add(b, ", ");
        str_num(b, t->pts[i].y);
        if (t->kind == KIND_2D) {
            str_add(b, ", ");
            str_num(b, t->pts[i].z);
        }
        str_add(b, "\n");
    }
}

static int write_text_file(const char *path, const char *text)
{
    FILE *f;
    int ok;
    if (!path || !*path)
        return FILEIO_ERROR;
    f = fopen(path, "w");
    if (!f)
        return FILEIO_ERROR;
    ok = fputs(text, f) >= 0;
    ok = (fclose(f) == 0) && ok;
    return ok ? NO_ERROR : FILEIO_ERROR;
}

/* ---------------------------------------------------------------- .tab file in */

static char *trim(char *s)
{
    char *e;
    while (*s == ' ' || *s == '\t')
        s++;
    e = s + strlen(s);
    while (e > s && (e[-1] == ' ' || e[-1] == '\t' || e[-1] == '\r' || e[-1] == '\n'))
        *--e = '\0';
    return s;
}

/* Parses "a, b[, c]" into want numbers; 0 if the line isn't exactly that. */
static int parse_numbers(char *line, int want, float *v)
{
    int k = 0;
    char *p = line;
    for (;;) {
        char *end;
        double d;
        while (*p == ' ' || *p == '\t')
            p++;
        d = strtod(p, &end);
        if (end == p || k == want || !isfinite(d))
            return 0;
        v[k++] = (float)d;
        p = end;
        while (*p == ' ' || *p == '\t' || *p == '\r' || *p == '\n')
            p++;
        if (*p == '\0')
            return k == want;
        if (*p != ',')
            return 0;
        p++;
    }
}

/* Reads a .tab file into *t (kind set by the caller). Returns TABLE_NOT_FOUND if the file
 * can't be opened, WRONG_TABLE_TYPE if it holds the other kind of table. A 1D file without a
 * Table_Type line (QDTable.SaveTabFile writes none) is taken as 1D. */
static int read_tab(const char *path, Table *t)
{
    FILE *f = fopen(path, "r");
    char line[4096];
    int in_data = 0, rc = NO_ERROR;
    int want = t->kind == KIND_2D ? 3 : 2, seen_type = 0;
    if (!f)
        return errno == ENOENT ? TABLE_NOT_FOUND : FILEIO_ERROR;
    while (rc == NO_ERROR && fgets(line, sizeof line, f)) {
        char *s = trim(line);
        if (!in_data) {
            char *colon, *key, *val;
            if (strstr(s, "[Data]")) {
                in_data = 1;
                if (!seen_type && t->kind == KIND_2D)
                    rc = WRONG_TABLE_TYPE;
                continue;
            }
            if (strncasecmp(s, "INFO,", 5) != 0 || !(colon = strchr(s, ':')))
                continue;
            *colon = '\0';
            key = trim(s + 5);
            val = trim(colon + 1);
            if (!strcasecmp(key, "TableID")) {
                set_text(t->id, val);
            } else if (!strcasecmp(key, "Table_Type")) {
                seen_type = 1;
                if (strcasecmp(val, t->kind == KIND_2D ? "2D" : "1D") != 0)
                    rc = WRONG_TABLE_TYPE;
            } else if (!strcasecmp(key, "Thermometer_Serial_Number")) {
                set_text(t->serial, val);
            } else if (!strcasecmp(key, "Table_Comment")) {
                set_text(t->comment, val);
            } else if (!strcasecmp(key, t->kind == KIND_2D ? "Temperature_Data_Interpolation"
                                                           : "Input_Data_Interpolation")) {
                t->xcode = atoi(val);
                if (!valid_code(t->xcode))
                    rc = INVALID_LIN_CODE;
            } else if (!strcasecmp(key, t->kind == KIND_2D ? "Field_Data_Interpolation"
                                                           : "Output_Data_Interpolation")) {
                t->ycode = atoi(val);
                if (!valid_code(t->ycode))
                    rc = INVALID_LIN_CODE;
            }
        } else {
            float v[3] = {0, 0, 0};
            if (parse_numbers(s, want, v))   /* other lines (the label row) are skipped */
                rc = add_point(t, v[0], v[1], v[2]);
        }
    }
    fclose(f);
    if (rc == NO_ERROR && !in_data)
        rc = FILEIO_ERROR;
    return rc;
}

/* ---------------------------------------------------------------- database folder */

static void db_folder(char *buf, size_t size)
{
    const char *db = getenv("QDTABLES_DB");
    const char *home = getenv("HOME");
    if (db && *db)
        snprintf(buf, size, "%s", db);
    else if (home && *home)
        snprintf(buf, size, "%s/.qdtables", home);
    else
        snprintf(buf, size, ".qdtables");
}

/* <folder>/<ID><suffix>, with characters a file name can't hold replaced by '_'. */
static void db_path(char *buf, size_t size, const char *id, const char *suffix)
{
    char folder[1024], name[TEXT_MAX];
    size_t i;
    db_folder(folder, sizeof folder);
    for (i = 0; id[i] && i < sizeof name - 1; i++)
        name[i] = (strchr("/\\:*?\"<>|", id[i]) || (unsigned char)id[i] < 32) ? '_' : id[i];
    name[i] = '\0';
    snprintf(buf, size, "%s/%s%s", folder, name, suffix);
}

static int mkdir_p(const char *dir)
{
    char tmp[1024];
    char *p;
    struct stat st;
    snprintf(tmp, sizeof tmp, "%s", dir);
    for (p = tmp + 1; *p; p++) {
        if (*p == '/') {
            *p = '\0';
            mkdir(tmp, 0777);
            *p = '/';
        }
    }
    mkdir(tmp, 0777);
    return stat(tmp, &st) == 0 && S_ISDIR(st.st_mode);
}

static int send_to_db(Table *t)
{
    char folder[1024], path[1400], tmp[1500];
    Str b = {0};
    int rc;
    if (t->n == 0)
        return TOO_FEW_POINTS;
    if (!table_id(t)[0])
        return INVALID_INDEX;
    db_folder(folder, sizeof folder);
    if (!mkdir_p(folder) || access(folder, W_OK) != 0)
        return DB_CONNECTION_ERROR;
    db_path(path, sizeof path, table_id(t), t->kind == KIND_2D ? "-2D.tab" : ".tab");
    snprintf(tmp, sizeof tmp, "%s.%d.tmp", path, (int)getpid());
    tab_text(t, &b);
    rc = write_text_file(tmp, b.s ? b.s : "");
    free(b.s);
    if (rc == NO_ERROR && rename(tmp, path) != 0)
        rc = FILEIO_ERROR;
    if (rc != NO_ERROR)
        unlink(tmp);
    return rc;
}

static int read_from_db(Table *t, const char *id)
{
    char folder[1024], path[1400], other[1400];
    struct stat st;
    Table loaded;
    int rc;
    const char *mine = t->kind == KIND_2D ? "-2D.tab" : ".tab";
    const char *theirs = t->kind == KIND_2D ? ".tab" : "-2D.tab";
    if (!id || !*id)
        return TABLE_NOT_FOUND;
    db_folder(folder, sizeof folder);
    if (stat(folder, &st) != 0 || !S_ISDIR(st.st_mode))
        return DB_CONNECTION_ERROR;
    db_path(path, sizeof path, id, mine);
    memset(&loaded, 0, sizeof loaded);
    loaded.kind = t->kind;
    rc = read_tab(path, &loaded);
    if (rc == TABLE_NOT_FOUND) {
        db_path(other, sizeof other, id, theirs);
        if (access(other, R_OK) == 0)
            rc = WRONG_TABLE_TYPE;
    }
    if (rc != NO_ERROR) {
        free(loaded.pts);
        return rc;
    }
    if (!loaded.id[0])
        set_text(loaded.id, id);
    free(t->pts);
    *t = loaded;
    return NO_ERROR;
}

/* ---------------------------------------------------------------- module writes */

static int module_write(short handle, int kind, const char *what, short node, short number,
                        const char *section)
{
    int rc;
    Table *t = get_table(handle, kind, &rc);
    const char *logname = getenv("QDTABLES_LOG");
    if (!t)
        return rc;
    if (node < 1 || node > 127)
        return GEN_NODE_ERROR;
    if (t->n == 0)
        return TOO_FEW_POINTS;
    if (logname && *logname) {
        FILE *f = fopen(logname, "a");
        if (f) {
            fprintf(f, "%s node=%d %s=%d%s%s id=%s points=%d\n", what, node,
                    section ? "srom" : "table", number, section ? " section=" : "",
                    section ? section : "", table_id(t), t->n);
            fclose(f);
        }
    }
    return NO_ERROR;
}

/* ================================================================ exported: both kinds */

EXPORT short SetLinearizationCodes(short table_handle, short x_code, short y_code)
{
    int rc;
    Table *t;
    enter();
    t = get_table(table_handle, 0, &rc);
    if (t) {
        if (!valid_code(x_code) || !valid_code(y_code)) {
            rc = INVALID_LIN_CODE;
        } else {
            t->xcode = x_code;
            t->ycode = y_code;
        }
    }
    return leave(rc);
}

EXPORT short SetCalTableID(short table_handle, const char *thermometer_serial_no,
                           const char *table_id_text, const char *comment)
{
    int rc, cut;
    Table *t;
    enter();
    t = get_table(table_handle, 0, &rc);
    if (t) {
        cut = set_text(t->serial, thermometer_serial_no);
        cut |= set_text(t->id, table_id_text);
        cut |= set_text(t->comment, comment);
        if (cut)
            rc = TRUNCATED_STRING;
    }
    return leave(rc);
}

EXPORT short GetTableID(short table_handle, unsigned char *id_bytes, short buffer_length)
{
    int rc;
    Table *t;
    enter();
    t = get_table(table_handle, 0, &rc);
    if (t)
        rc = copy_out(id_bytes, buffer_length, table_id(t));
    return leave(rc);
}

/* ================================================================ exported: 1D */

EXPORT short NewCalTable(void)
{
    enter();
    return leave(new_table(KIND_1D));
}

EXPORT short AddPointToCalTable(short table_handle, float resistance, float temperature)
{
    int rc;
    Table *t;
    enter();
    t = get_table(table_handle, KIND_1D, &rc);
    if (t)
        rc = add_point(t, resistance, temperature, 0);
    return leave(rc);
}

EXPORT short ExtrapolateCalTable(short table_handle, float max_temperature, float min_temperature)
{
    int rc, n;
    Table *t;
    Pair *c, first, second, last, before_last;
    double t_first, t_last, t_hot, t_cold, W;
    float hi = max_temperature, lo = min_temperature;
    enter();
    t = get_table(table_handle, KIND_1D, &rc);
    if (!t)
        return leave(rc);
    if (isnan(hi) || isnan(lo))
        return leave(TABLE_GEN_ERROR);
    if (lo > hi) {
        float s = lo;
        lo = hi;
        hi = s;
    }
    rc = curve_1d(t, &c, &n);
    if (rc != NO_ERROR)
        return leave(rc);
    first = c[0];
    second = c[1];
    last = c[n - 1];
    before_last = c[n - 2];
    free(c);
    if (!unlin(t->ycode, first.w, &t_first) || !unlin(t->ycode, last.w, &t_last))
        return leave(TABLE_GEN_ERROR);
    /* hot end: the end with the higher temperature; cold end: the other. A limit within float
     * rounding of an end counts as reached, so a second call adds nothing. */
    t_hot = t_first > t_last ? t_first : t_last;
    t_cold = t_first < t_last ? t_first : t_last;
    if (hi > t_hot + 1e-6 * fabs(t_hot)) {
        if (t_first == t_last || !lin(t->ycode, hi, &W))
            return leave(TABLE_GEN_ERROR);
        rc = t_first > t_last ? extend_1d(t, &first, &second, hi, W, 1)
                              : extend_1d(t, &last, &before_last, hi, W, 0);
        if (rc != NO_ERROR)
            return leave(rc);
    }
    if (lo < t_cold - 1e-6 * fabs(t_cold)) {
        if (t_first == t_last || !lin(t->ycode, lo, &W))
            return leave(TABLE_GEN_ERROR);
        rc = t_first < t_last ? extend_1d(t, &first, &second, lo, W, 1)
                              : extend_1d(t, &last, &before_last, lo, W, 0);
        if (rc != NO_ERROR)
            return leave(rc);
    }
    return leave(NO_ERROR);
}

EXPORT short GetInterpolatedTemperature(short table_handle, float resistance, float *temperature)
{
    int rc, n;
    Table *t;
    Pair *c;
    double u, T;
    enter();
    t = get_table(table_handle, KIND_1D, &rc);
    if (!t)
        return leave(rc);
    rc = curve_1d(t, &c, &n);
    if (rc != NO_ERROR)
        return leave(rc);
    /* a resistance the code can't take (e.g. <= 0 under Log) gives NaN */
    if (!lin(t->xcode, resistance, &u) || !unlin(t->ycode, interp(c, n, u), &T))
        T = NAN;
    free(c);
    if (temperature)
        *temperature = (float)T;
    return leave(NO_ERROR);
}

EXPORT short GetCalTableStr(short table_handle, unsigned char *table_string_bytes, short length)
{
    int rc;
    Table *t;
    Str b = {0};
    enter();
    t = get_table(table_handle, KIND_1D, &rc);
    if (t) {
        table_string(t, &b);
        rc = copy_out(table_string_bytes, length, b.s ? b.s : "");
        free(b.s);
    }
    return leave(rc);
}

EXPORT short WriteCalTableToFile(short table_handle, const char *filename)
{
    int rc;
    Table *t;
    Str b = {0};
    enter();
    t = get_table(table_handle, KIND_1D, &rc);
    if (t) {
        tab_text(t, &b);
        rc = write_text_file(filename, b.s ? b.s : "");
        free(b.s);
    }
    return leave(rc);
}

EXPORT short SendCalTableToDatabase(short table_handle)
{
    int rc;
    Table *t;
    enter();
    t = get_table(table_handle, KIND_1D, &rc);
    if (t)
        rc = send_to_db(t);
    return leave(rc);
}

EXPORT short GetCalTableFromDatabase(short table_handle, const char *table_id_text)
{
    int rc;
    Table *t;
    enter();
    t = get_table(table_handle, KIND_1D, &rc);
    if (t)
        rc = read_from_db(t, table_id_text);
    return leave(rc);
}

EXPORT short WriteCalTableToModuleRAM(short table_handle, short module_number, short table_number)
{
    int rc;
    enter();
    rc = module_write(table_handle, KIND_1D, "WriteCalTableToModuleRAM", module_number,
                      table_number, NULL);
    return leave(rc);
}

EXPORT short WriteCalTableToModuleSROM(short table_handle, short module_number, short srom_number,
                                       const char *section_name)
{
    int rc;
    enter();
    rc = module_write(table_handle, KIND_1D, "WriteCalTableToModuleSROM", module_number,
                      srom_number, section_name ? section_name : "");
    return leave(rc);
}

/* ================================================================ exported: 2D (MR) */

EXPORT short NewMRCalTable(void)
{
    enter();
    return leave(new_table(KIND_2D));
}

EXPORT short AddPointToMRCalTable(short table_handle, float temperature, float field,
                                  float correction_value)
{
    int rc;
    Table *t;
    enter();
    t = get_table(table_handle, KIND_2D, &rc);
    if (t)
        rc = add_point(t, temperature, field, correction_value);
    return leave(rc);
}

/* Adds a row at linearized field V (|field| value fieldval), with the temperatures of row
 * `near` and corrections continued from rows near and next (next < 0: copied from near). */
static int add_row(Table *t, const Row *rows, int near, int next, double V, float fieldval)
{
    int i, rc;
    for (i = 0; i < rows[near].n; i++) {
        double u = rows[near].c[i].u, T, c = rows[near].c[i].w;
        if (next >= 0) {
            double c2 = interp(rows[next].c, rows[next].n, u);
            c = c + (V - rows[near].v) * (c2 - c) / (rows[next].v - rows[near].v);
        }
        if (!unlin(t->xcode, u, &T) || !isfinite(c))
            return TABLE_GEN_ERROR;
        rc = add_point(t, (float)T, fieldval, (float)c);
        if (rc != NO_ERROR)
            return rc;
    }
    return NO_ERROR;
}

EXPORT short ExtrapolateMRCalTable(short table_handle, float max_temperature, float min_temperature,
                                   float max_field, float min_field)
{
    int rc, nrows, i;
    Table *t;
    Row *rows;
    double U1, U2, Ulo, Uhi, V, tol;
    float Tlo, Thi, Blo, Bhi;
    enter();
    t = get_table(table_handle, KIND_2D, &rc);
    if (!t)
        return leave(rc);
    if (isnan(max_temperature) || isnan(min_temperature) || isnan(max_field) || isnan(min_field))
        return leave(TABLE_GEN_ERROR);
    /* temperature: every row reaches both limits */
    if (!lin(t->xcode, min_temperature, &U1) || !lin(t->xcode, max_temperature, &U2))
        return leave(TABLE_GEN_ERROR);
    Ulo = U1 < U2 ? U1 : U2;
    Uhi = U1 < U2 ? U2 : U1;
    Tlo = U1 < U2 ? min_temperature : max_temperature;
    Thi = U1 < U2 ? max_temperature : min_temperature;
    rc = rows_2d(t, &rows, &nrows, &tol);
    if (rc != NO_ERROR)
        return leave(rc);
    for (i = 0; i < nrows && rc == NO_ERROR; i++) {
        const Row *r = &rows[i];
        if (Ulo < r->c[0].u)
            rc = add_point(t, Tlo, r->field, (float)interp(r->c, r->n, Ulo));
        if (rc == NO_ERROR && Uhi > r->c[r->n - 1].u)
            rc = add_point(t, Thi, r->field, (float)interp(r->c, r->n, Uhi));
    }
    free_rows(rows, nrows);
    if (rc != NO_ERROR)
        return leave(rc);
    /* field (as |field|): rows at the limits the rows don't reach */
    if (min_field <= 0 && max_field >= 0) {
        Blo = 0;
        Bhi = fabsf(min_field) > fabsf(max_field) ? fabsf(min_field) : fabsf(max_field);
    } else {
        Blo = fabsf(min_field) < fabsf(max_field) ? fabsf(min_field) : fabsf(max_field);
        Bhi = fabsf(min_field) < fabsf(max_field) ? fabsf(max_field) : fabsf(min_field);
    }
    rc = rows_2d(t, &rows, &nrows, &tol);
    if (rc != NO_ERROR)
        return leave(rc);
    if (lin(t->ycode, Blo, &V)) {
        if (V < rows[0].v - tol)
            rc = add_row(t, rows, 0, nrows > 1 ? 1 : -1, V, Blo);
    } else {
        rc = TABLE_GEN_ERROR;
    }
    if (rc == NO_ERROR && lin(t->ycode, Bhi, &V)) {
        if (V > rows[nrows - 1].v + tol)
            rc = add_row(t, rows, nrows - 1, nrows > 1 ? nrows - 2 : -1, V, Bhi);
    } else if (rc == NO_ERROR) {
        rc = TABLE_GEN_ERROR;
    }
    free_rows(rows, nrows);
    return leave(rc);
}

EXPORT short GetCorrectedTemperature(short table_handle, float temperature, float field,
                                     float *corrected_temperature)
{
    int rc, nrows;
    Table *t;
    Row *rows;
    double u, v, tol, result = NAN;
    enter();
    t = get_table(table_handle, KIND_2D, &rc);
    if (!t)
        return leave(rc);
    rc = rows_2d(t, &rows, &nrows, &tol);
    if (rc != NO_ERROR)
        return leave(rc);
    /* a temperature or field the codes can't take gives NaN */
    if (lin(t->xcode, temperature, &u) && lin(t->ycode, fabsf(field), &v))
        result = temperature * (1.0 + correction(rows, nrows, u, v));
    free_rows(rows, nrows);
    if (corrected_temperature)
        *corrected_temperature = (float)result;
    return leave(NO_ERROR);
}

EXPORT short GetMRCalTableStr(short table_handle, unsigned char *table_string_bytes, short length)
{
    int rc;
    Table *t;
    Str b = {0};
    enter();
    t = get_table(table_handle, KIND_2D, &rc);
    if (t) {
        table_string(t, &b);
        rc = copy_out(table_string_bytes, length, b.s ? b.s : "");
        free(b.s);
    }
    return leave(rc);
}

EXPORT short WriteMRCalTableToFile(short table_handle, const char *filename)
{
    int rc;
    Table *t;
    Str b = {0};
    enter();
    t = get_table(table_handle, KIND_2D, &rc);
    if (t) {
        tab_text(t, &b);
        rc = write_text_file(filename, b.s ? b.s : "");
        free(b.s);
    }
    return leave(rc);
}

EXPORT short SendMRCalTableToDatabase(short table_handle)
{
    int rc;
    Table *t;
    enter();
    t = get_table(table_handle, KIND_2D, &rc);
    if (t)
        rc = send_to_db(t);
    return leave(rc);
}

EXPORT short GetMRCalTableFromDatabase(short table_handle, const char *table_id_text)
{
    int rc;
    Table *t;
    enter();
    t = get_table(table_handle, KIND_2D, &rc);
    if (t)
        rc = read_from_db(t, table_id_text);
    return leave(rc);
}

EXPORT short WriteMRCalTableToModuleRAM(short table_handle, short module_number, short table_number)
{
    int rc;
    enter();
    rc = module_write(table_handle, KIND_2D, "WriteMRCalTableToModuleRAM", module_number,
                      table_number, NULL);
    return leave(rc);
}

EXPORT short WriteMRCalTableToModuleSROM(short table_handle, short module_number, short srom_number,
                                         const char *section_name)
{
    int rc;
    enter();
    rc = module_write(table_handle, KIND_2D, "WriteMRCalTableToModuleSROM", module_number,
                      srom_number, section_name ? section_name : "");
    return leave(rc);
}
