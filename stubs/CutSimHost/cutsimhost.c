/* Stand-in for the CutSim simulation engine and renderer, CutSimHost.dll, which can't be had here.
 * It exports every CutSim_* function that CutSimPaletteControl imports, with the same signatures
 * (cdecl, UTF-16 strings), and keeps the state the calls set. It DRAWS NOTHING: it reads the .cl's
 * MW_RELMOVE / MW_RELARCMOVE rows and MW_TOOL_ lines and the stock STL's box, moves through the
 * rows, reports tool changes (event 4) and counts the rapids that end inside the stock as
 * collisions. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef void (*log_cb)(int level, const uint16_t *message);
typedef void (*event_cb)(int eventId, int intData, const uint16_t *textData);

enum { EVT_TOOL_CHANGED = 4, LOG_ERROR = 2 };

typedef struct { double p[3]; int rapid, tool, row; } Move;
typedef struct { char text[256]; int number; double diameter; } Tool;

static log_cb g_log;
static event_cb g_event;
static int g_created, g_speed, g_view, g_w, g_h;
static int g_toolpathVisible = 1, g_toolVisible = 1, g_ghostVisible = 1, g_edgesVisible = 1;
static Move *g_moves;
static int g_nmoves, g_cur = -1, g_shownTool = -1, g_loaded;
static Tool *g_tools;
static int g_ntools;
static int g_hasStock;
static double g_lo[3], g_hi[3];
static int *g_hits, g_nhits;

static void narrow(const uint16_t *w, char *out, size_t cap)
{
    size_t n = 0;
    for (; w && w[n] && n < cap - 1; n++)
        out[n] = w[n] == '\\' ? '/' : (char)w[n];
    out[n] = 0;
}

static void widen(const char *s, uint16_t *out, int cap)
{
    int n = 0;
    for (; s[n] && n < cap - 1; n++)
        out[n] = (unsigned char)s[n];
    if (cap > 0)
        out[n] = 0;
}

static void say(int level, const char *fmt, const char *arg)
{
    char msg[600];
    uint16_t w[600];
    if (!g_log)
        return;
    snprintf(msg, sizeof msg, fmt, arg);
    widen(msg, w, 600);
    g_log(level, w);
}

static void unload(void)
{
    free(g_moves); free(g_tools); free(g_hits);
    g_moves = NULL; g_tools = NULL; g_hits = NULL;
    g_nmoves = g_ntools = g_nhits = g_hasStock = g_loaded = 0;
    g_cur = g_shownTool = -1;
}

static int read_cl(const char *path)
{
    char line[2048];
    int row = 0;
    FILE *f = fopen(path, "r");
    if (!f)
        return 0;
    while (fgets(line, sizeof line, f)) {
        row++;
        line[strcspn(line, "\r\n")] = 0;
        if (!strncmp(line, "MW_TOOL_NUMBER ", 15)) {
            g_tools = realloc(g_tools, (g_ntools + 1) * sizeof *g_tools);
            memset(&g_tools[g_ntools], 0, sizeof *g_tools);
            g_tools[g_ntools].number = atoi(line + 15);
            snprintf(g_tools[g_ntools].text, sizeof g_tools->text, "%.100s", line + 15);
            g_ntools++;
        } else if (!strncmp(line, "MW_TOOL_COMMENT ", 16) && g_ntools) {
            Tool *t = &g_tools[g_ntools - 1];
            char *c = line + 16;
            size_t n;
            if (*c == '"')
                c++;
            n = strlen(c);
            if (n && c[n - 1] == '"')
                c[n - 1] = 0;
            snprintf(t->text + strlen(t->text), sizeof t->text - strlen(t->text), " %s", c);
        } else if (!strncmp(line, "MW_TOOL_DEF_APT ", 16) && g_ntools) {
            g_tools[g_ntools - 1].diameter = atof(line + 16);
        } else if (!strncmp(line, "MW_RELMOVE ", 11) || !strncmp(line, "MW_RELARCMOVE ", 14)) {
            Move m = { { 0, 0, 0 }, strstr(line, " RAPID ") != NULL, g_ntools - 1, row };
            char *tok = strtok(line, " ");
            while ((tok = strtok(NULL, " ")))
                if (tok[0] >= 'X' && tok[0] <= 'Z' && tok[1])
                    m.p[tok[0] - 'X'] = atof(tok + 1);
            g_moves = realloc(g_moves, (g_nmoves + 1) * sizeof *g_moves);
            g_moves[g_nmoves++] = m;
        }
    }
    fclose(f);
    return 1;
}

/* The box of an ASCII or binary STL; 0 when the file holds no facets. */
static int read_stl_box(FILE *f)
{
    char line[512];
    double v[3];
    long size;
    int n = 0;
    uint32_t count;
    fseek(f, 0, SEEK_END);
    size = ftell(f);
    fseek(f, 80, SEEK_SET);
    if (size >= 84 && fread(&count, 4, 1, f) == 1 && size == 84 + 50L * count) {
        for (uint32_t i = 0; i < count * 3; i++) {
            float p[3];
            fseek(f, 84 + 50L * (i / 3) + 12 + 12L * (i % 3), SEEK_SET);
            if (fread(p, 4, 3, f) != 3)
                return 0;
            for (int k = 0; k < 3; k++) {
                if (!n || p[k] < g_lo[k]) g_lo[k] = p[k];
                if (!n || p[k] > g_hi[k]) g_hi[k] = p[k];
            }
            n++;
        }
        return n > 0;
    }
    fseek(f, 0, SEEK_SET);
    while (fgets(line, sizeof line, f))
        if (sscanf(line, " vertex %lf %lf %lf", &v[0], &v[1], &v[2]) == 3) {
            for (int k = 0; k < 3; k++) {
                if (!n || v[k] < g_lo[k]) g_lo[k] = v[k];
                if (!n || v[k] > g_hi[k]) g_hi[k] = v[k];
            }
            n++;
        }
    return n > 0;
}

static void go_to(int i)
{
    g_cur = i;
    if (i < 0 || g_moves[i].tool < 0 || g_moves[i].tool == g_shownTool)
        return;
    g_shownTool = g_moves[i].tool;
    if (g_event) {
        uint16_t w[256];
        widen(g_tools[g_shownTool].text, w, 256);
        g_event(EVT_TOOL_CHANGED, g_tools[g_shownTool].number, w);
    }
}

/* Stopped, the simulation sits on the first row. */
void CutSim_Stop(void)
{
    g_cur = g_shownTool = -1;
    if (g_nmoves)
        go_to(0);
}

void CutSim_SetLogCallback(log_cb cb) { g_log = cb; }
void CutSim_SetEventCallback(event_cb cb) { g_event = cb; }

void *CutSim_Create(void *parent, int x, int y, int w, int h)
{
    (void)parent; (void)x; (void)y;
    g_created = 1;
    g_w = w;
    g_h = h;
    return &g_created;
}

void CutSim_Destroy(void) { unload(); g_created = 0; }
int CutSim_IsInitialized(void) { return g_created; }
void CutSim_Resize(int w, int h) { g_w = w; g_h = h; }
void CutSim_SetSpeed(int speed) { g_speed = speed; }
int CutSim_GetSpeed(void) { return g_speed; }
void CutSim_SetView(int viewId) { g_view = viewId; }
void CutSim_FitToScreen(void) { }
void CutSim_SetToolpathVisible(int v) { g_toolpathVisible = v; }
void CutSim_SetToolVisible(int v) { g_toolVisible = v; }
void CutSim_SetStockGhostVisible(int v) { g_ghostVisible = v; }
void CutSim_SetStockEdgesVisible(int v) { g_edgesVisible = v; }

int CutSim_LoadCL(const uint16_t *cl, const uint16_t *stl, const uint16_t *stlSk, const uint16_t *tl)
{
    char path[1024];
    FILE *f;
    (void)tl;
    unload();
    narrow(cl, path, sizeof path);
    if (!read_cl(path)) {
        say(LOG_ERROR, "Cannot read the toolpath %s", path);
        return 0;
    }
    narrow(stl, path, sizeof path);
    f = fopen(path, "rb");
    if (!f) {
        narrow(stlSk, path, sizeof path);
        f = fopen(path, "rb");
    }
    if (f) {
        g_hasStock = read_stl_box(f);
        fclose(f);
        if (!g_hasStock) {
            say(LOG_ERROR, "Cannot read the stock %s", path);
            unload();
            return 0;
        }
    }
    g_loaded = 1;
    CutSim_Stop();
    return 1;
}

void CutSim_StepForward(void) { if (g_cur < g_nmoves - 1) go_to(g_cur + 1); }
void CutSim_StepBackward(void) { if (g_cur > 0) go_to(g_cur - 1); }
void CutSim_Play(void) { while (g_cur < g_nmoves - 1) go_to(g_cur + 1); }
void CutSim_Pause(void) { }
void CutSim_Reset(void) { CutSim_Stop(); g_nhits = 0; }

int CutSim_SimulateAll(void)
{
    if (!g_loaded)
        return 0;
    CutSim_Play();
    g_nhits = 0;
    g_hits = realloc(g_hits, (g_nmoves + 1) * sizeof *g_hits);
    for (int i = 0; i < g_nmoves; i++) {
        const double *p = g_moves[i].p;
        if (g_hasStock && g_moves[i].rapid && p[0] > g_lo[0] && p[0] < g_hi[0] && p[1] > g_lo[1] && p[1] < g_hi[1] &&
            p[2] > g_lo[2] && p[2] < g_hi[2])
            g_hits[g_nhits++] = i;
    }
    return 1;
}

int CutSim_GetCollisionCount(void) { return g_nhits; }

int CutSim_GetCollision(int index, double *x, double *y, double *z, uint16_t *desc, int descLen)
{
    char text[128];
    const Move *m;
    if (index < 0 || index >= g_nhits)
        return 0;
    m = &g_moves[g_hits[index]];
    *x = m->p[0]; *y = m->p[1]; *z = m->p[2];
    snprintf(text, sizeof text, "Rapid move into the stock (line %d)", m->row);
    widen(text, desc, descLen);
    return 1;
}

int CutSim_GetCurrentTool(uint16_t *desc, int descLen, int *toolNumber, double *diameter)
{
    const Tool *t;
    if (g_cur < 0 || g_moves[g_cur].tool < 0)
        return 0;
    t = &g_tools[g_moves[g_cur].tool];
    widen(t->text, desc, descLen);
    *toolNumber = t->number;
    *diameter = t->diameter;
    return 1;
}

/* Writes the stock's box as a binary STL of 12 facets. */
int CutSim_ExportStockStl(const uint16_t *filePath, float tolerance)
{
    static const int quads[6][4] = { {0, 2, 3, 1}, {4, 5, 7, 6}, {0, 1, 5, 4}, {2, 6, 7, 3}, {0, 4, 6, 2}, {1, 3, 7, 5} };
    static const float normals[6][3] = { {0, 0, -1}, {0, 0, 1}, {0, -1, 0}, {0, 1, 0}, {-1, 0, 0}, {1, 0, 0} };
    char path[1024], header[80] = "CutSim stand-in stock";
    uint32_t count = 12;
    uint16_t attr = 0;
    FILE *f;
    (void)tolerance;
    if (!g_hasStock)
        return -1;
    narrow(filePath, path, sizeof path);
    f = fopen(path, "wb");
    if (!f) {
        say(LOG_ERROR, "Cannot write %s", path);
        return -1;
    }
    fwrite(header, 1, 80, f);
    fwrite(&count, 4, 1, f);
    for (int q = 0; q < 6; q++)
        for (int t = 0; t < 2; t++) {
            int c[3] = { quads[q][0], quads[q][t + 1], quads[q][t + 2] };
            fwrite(normals[q], 4, 3, f);
            for (int k = 0; k < 3; k++) {
                float v[3] = { (float)(c[k] & 1 ? g_hi[0] : g_lo[0]), (float)(c[k] & 2 ? g_hi[1] : g_lo[1]),
                               (float)(c[k] & 4 ? g_hi[2] : g_lo[2]) };
                fwrite(v, 4, 3, f);
            }
            fwrite(&attr, 2, 1, f);
        }
    fclose(f);
    return (int)count;
}
