/* Stand-in for Footy.dll, the native text-editor control that FootyCtrl wraps.
 * It keeps a real editor per id (text, lines, selection, caret, clipboard, undo and redo,
 * indent, marks, metrics) and calls back as the control would, but it has no window and
 * draws nothing: position, visibility, colours, highlight and emphasis are only kept.
 * Strings are bytes (UTF-8 under Mono); lines and positions count from 0.
 * StubRightClick, StubMouseMove and StubPickFont play the person at the editor's window. */
#include <stdlib.h>
#include <string.h>

#define F_RET_OK -1
#define F_RET_FAILED -2
#define F_RET_OUTID -5
#define F_RET_CANCELED -6
#define F_RET_CANNOTWRITE -7
#define F_RET_OVER_LINE -9
#define F_RET_NSELECTING -12
#define LF_FACESIZE 32
#define RETLINE_AUTO 4
#define F_SM_TAB 0
#define F_SM_INSERTMODE 12
#define SET_METRICS 19
#define SET_COLORS 21
#define MARK_TYPES 6
#define FECM_COMMAND 0
enum { FECH_PASTE = 5, FECH_CUT, FECH_UNDO, FECH_REDO, FECH_SETSEL = 10, FECH_SETTEXT,
       FECH_INDENT, FECH_REINDENT };
enum { F_GM_FONTWIDTH, F_GM_FONTHEIGHT, F_GM_UNDOREM, F_GM_REDOREM, F_GM_CARETPOS_X,
       F_GM_CARETPOS_Y };

typedef void (*FuncStatus)(int id, void *param, int status);
typedef void (*FuncPlain)(int id, void *param);
typedef struct { char *text; int caret; } Snap;
typedef struct { Snap *at; int n, cap; } Stack;

typedef struct {
    char *text;
    int len, caret, selecting, sel_start, sel_end, writable;
    int *marks, nmarks;
    Stack undo, redo;
    int metrics[SET_METRICS];
    char font[LF_FACESIZE];
    int point;
    /* kept for a renderer that is not here */
    int x, y, dx, dy, visible, lapel, jpn, emphasis, colors[SET_COLORS], markvisible[MARK_TYPES];
    char *highlight;
    FuncStatus on_caret, on_change, on_ins, on_mouse;
    FuncPlain on_sel, on_context;
    void *p_caret, *p_change, *p_ins, *p_mouse, *p_sel, *p_context;
} Editor;

static Editor **editors;
static int n_editors = 1;
static char *clipboard;
static char pick_font[LF_FACESIZE];
static int pick_point = -1;

static Editor *get(int id)
{
    if (!editors)
        editors = calloc(n_editors, sizeof *editors);
    return id >= 0 && id < n_editors ? editors[id] : NULL;
}

#define EDITOR(id) Editor *e = get(id); if (!e) return F_RET_OUTID

static char *dup_n(const char *s, int n)
{
    char *d = malloc(n + 1);
    memcpy(d, s, n);
    d[n] = 0;
    return d;
}

static void push(Stack *s, Editor *e)
{
    if (s->n == s->cap)
        s->at = realloc(s->at, (s->cap = s->cap * 2 + 4) * sizeof *s->at);
    s->at[s->n].text = dup_n(e->text, e->len);
    s->at[s->n++].caret = e->caret;
}

static void clear(Stack *s)
{
    while (s->n)
        free(s->at[--s->n].text);
}

/* The byte after a line break that starts at i, or i where none does. */
static int after_break(const char *t, int len, int i)
{
    if (i < len && t[i] == '\r')
        return i + 1 < len && t[i + 1] == '\n' ? i + 2 : i + 1;
    return i < len && t[i] == '\n' ? i + 1 : i;
}

/* Finds the start and length of line n; gives 0 where there is no such line. */
static int line_at(Editor *e, int n, int *start, int *len)
{
    int i = 0, line = 0;
    for (;;) {
        int end = i;
        while (end < e->len && after_break(e->text, e->len, end) == end)
            end++;
        if (line == n) {
            *start = i;
            *len = end - i;
            return 1;
        }
        if (end == e->len || n < 0)
            return 0;
        i = after_break(e->text, e->len, end);
        line++;
    }
}

/* The line and position in it of a byte offset. */
static int line_of(Editor *e, int offset, int *pos)
{
    int start, len, n = 0;
    while (line_at(e, n + 1, &start, &len) && start <= offset)
        n++;
    line_at(e, n, &start, &len);
    *pos = offset - start;
    return n;
}

static int clamp(int v, int hi)
{
    return v < 0 ? 0 : v > hi ? hi : v;
}

static void set_caret(int id, Editor *e, int offset)
{
    if (e->caret != offset) {
        e->caret = offset;
        if (e->on_caret)
            e->on_caret(id, e->p_caret, FECM_COMMAND);
    }
}

static void set_sel(int id, Editor *e, int start, int end)
{
    int selecting = start != end;
    if (selecting != e->selecting || (selecting && (start != e->sel_start || end != e->sel_end))) {
        e->selecting = selecting;
        e->sel_start = start;
        e->sel_end = end;
        if (e->on_sel)
            e->on_sel(id, e->p_sel);
    }
}

static void changed(int id, Editor *e, int status, int caret)
{
    set_sel(id, e, 0, 0);
    set_caret(id, e, clamp(caret, e->len));
    if (e->on_change)
        e->on_change(id, e->p_change, status);
}

/* Replaces bytes from..to with s as one undoable change. */
static void edit(int id, Editor *e, int from, int to, const char *s, int status)
{
    int n = strlen(s);
    char *t = malloc(e->len - (to - from) + n + 1);
    push(&e->undo, e);
    clear(&e->redo);
    memcpy(t, e->text, from);
    memcpy(t + from, s, n);
    memcpy(t + from + n, e->text + to, e->len - to + 1);
    free(e->text);
    e->text = t;
    e->len += n - (to - from);
    changed(id, e, status, from + n);
}

static int sel_low(Editor *e)
{
    return e->sel_start < e->sel_end ? e->sel_start : e->sel_end;
}

static int sel_high(Editor *e)
{
    return e->sel_start < e->sel_end ? e->sel_end : e->sel_start;
}

static int replace_sel(int id, Editor *e, const char *s, int status)
{
    if (!e->writable)
        return F_RET_CANNOTWRITE;
    if (e->selecting)
        edit(id, e, sel_low(e), sel_high(e), s, status);
    else
        edit(id, e, e->caret, e->caret, s, status);
    return F_RET_OK;
}

int GetFootyVer(void) { return 100; }
int GetFootyBetaVer(void) { return 0; }

int FootyRedim(int num)
{
    get(0);
    if (num > n_editors) {
        editors = realloc(editors, num * sizeof *editors);
        memset(editors + n_editors, 0, (num - n_editors) * sizeof *editors);
        n_editors = num;
    }
    return F_RET_OK;
}

int FootyDelete(int id)
{
    EDITOR(id);
    clear(&e->undo);
    clear(&e->redo);
    free(e->undo.at);
    free(e->redo.at);
    free(e->text);
    free(e->marks);
    free(e->highlight);
    free(e);
    editors[id] = NULL;
    return F_RET_OK;
}

int FootyCreate(int id, int hwnd, int x, int y, int dx, int dy)
{
    Editor *e;
    if (id < 0 || id >= n_editors)
        return F_RET_OUTID;
    FootyDelete(id);
    e = editors[id] = calloc(1, sizeof *e);
    e->text = dup_n("", 0);
    e->writable = e->visible = 1;
    e->metrics[F_SM_TAB] = 4;
    strcpy(e->font, "\xef\xbc\xad\xef\xbc\xb3 \xe3\x82\xb4\xe3\x82\xb7\xe3\x83\x83\xe3\x82\xaf");
    e->point = 11;
    e->x = x; e->y = y; e->dx = dx; e->dy = dy;
    (void)hwnd;
    return F_RET_OK;
}

int FootySetFocus(int id) { EDITOR(id); return F_RET_OK; }
int FootyRefresh(int id) { EDITOR(id); return F_RET_OK; }
void *FootyGetWnd(int id) { (void)id; return NULL; }

int FootySetPos(int id, int x, int y, int dx, int dy)
{
    EDITOR(id);
    e->x = x; e->y = y; e->dx = dx; e->dy = dy;
    return F_RET_OK;
}

int FootySetVisible(int id, int v) { EDITOR(id); e->visible = v; return F_RET_OK; }

int FootyCopy(int id)
{
    EDITOR(id);
    if (!e->selecting)
        return F_RET_NSELECTING;
    free(clipboard);
    clipboard = dup_n(e->text + sel_low(e), sel_high(e) - sel_low(e));
    return F_RET_OK;
}

int FootyCut(int id)
{
    EDITOR(id);
    if (!e->writable)
        return F_RET_CANNOTWRITE;
    if (FootyCopy(id) != F_RET_OK)
        return F_RET_NSELECTING;
    return replace_sel(id, e, "", FECH_CUT);
}

int FootyPaste(int id)
{
    EDITOR(id);
    if (!clipboard)
        return F_RET_FAILED;
    return replace_sel(id, e, clipboard, FECH_PASTE);
}

static int step(int id, Editor *e, Stack *from, Stack *to, int status)
{
    if (!e->writable)
        return F_RET_CANNOTWRITE;
    if (!from->n)
        return F_RET_FAILED;
    push(to, e);
    from->n--;
    free(e->text);
    e->text = from->at[from->n].text;
    e->len = strlen(e->text);
    changed(id, e, status, from->at[from->n].caret);
    return F_RET_OK;
}

int FootyUndo(int id)
{
    EDITOR(id);
    return step(id, e, &e->undo, &e->redo, FECH_UNDO);
}

int FootyRedo(int id)
{
    EDITOR(id);
    return step(id, e, &e->redo, &e->undo, FECH_REDO);
}

/* Indents (by a tab) or unindents (a tab, or up to a tab's width of spaces) each line that the
 * selection, or else the caret, is on. */
static int indent(int id, int in)
{
    int first, last, pos, start, len, end, n, i, k;
    char *block;
    EDITOR(id);
    if (!e->writable)
        return F_RET_CANNOTWRITE;
    first = line_of(e, e->selecting ? sel_low(e) : e->caret, &pos);
    last = e->selecting ? line_of(e, sel_high(e), &pos) : first;
    line_at(e, first, &start, &len);
    line_at(e, last, &end, &len);
    end += len;
    block = malloc(2 * (end - start) + last - first + 2);
    for (n = 0, i = start; ; ) {
        if (in)
            block[n++] = '\t';
        else if (e->text[i] == '\t')
            i++;
        else
            for (k = 0; k < e->metrics[F_SM_TAB] && e->text[i] == ' '; k++)
                i++;
        while (i < end && after_break(e->text, e->len, i) == i)
            block[n++] = e->text[i++];
        if (i == end)
            break;
        for (k = after_break(e->text, e->len, i); i < k; )
            block[n++] = e->text[i++];
    }
    block[n] = 0;
    k = e->selecting;
    edit(id, e, start, end, block, in ? FECH_INDENT : FECH_REINDENT);
    if (k)
        set_sel(id, e, start, start + n);
    free(block);
    return F_RET_OK;
}

int FootyIndent(int id) { return indent(id, 1); }
int FootyUnIndent(int id) { return indent(id, 0); }

int FootySelectAll(int id)
{
    EDITOR(id);
    set_sel(id, e, 0, e->len);
    set_caret(id, e, e->len);
    return F_RET_OK;
}

int FootySetText(int id, const char *text)
{
    EDITOR(id);
    edit(id, e, 0, e->len, text, FECH_SETTEXT);
    set_caret(id, e, 0);
    return F_RET_OK;
}

int FootyGetTextLength(int id) { EDITOR(id); return e->len; }

int FootyGetText(int id, char *out, int ret)
{
    EDITOR(id);
    if (ret != RETLINE_AUTO)
        return F_RET_FAILED; /* only the text as held is given */
    memcpy(out, e->text, e->len + 1);
    return F_RET_OK;
}

int FootyGetLines(int id)
{
    int start, len, n = 0;
    EDITOR(id);
    while (line_at(e, n, &start, &len))
        n++;
    return n;
}

int FootySetSelText(int id, const char *text)
{
    EDITOR(id);
    return replace_sel(id, e, text, FECH_SETSEL);
}

int FootyGetSelText(int id, char *out)
{
    EDITOR(id);
    if (!e->selecting)
        return F_RET_NSELECTING;
    memcpy(out, e->text + sel_low(e), sel_high(e) - sel_low(e));
    out[sel_high(e) - sel_low(e)] = 0;
    return F_RET_OK;
}

/* Mono frees the returned string, so it is a copy. */
char *FootyGetLineData(int id, int line)
{
    int start, len;
    Editor *e = get(id);
    if (!e || !line_at(e, line, &start, &len))
        return NULL;
    return dup_n(e->text + start, len);
}

int FootyGetLineLen(int id, int line)
{
    int start, len;
    EDITOR(id);
    return line_at(e, line, &start, &len) ? len : F_RET_OVER_LINE;
}

int FootySetSelB(int id, int start, int end)
{
    EDITOR(id);
    start = clamp(start, e->len);
    end = clamp(end, e->len);
    set_sel(id, e, start, end);
    set_caret(id, e, end);
    return F_RET_OK;
}

int FootyGetSelB(int id, int *start, int *end)
{
    EDITOR(id);
    if (!e->selecting) {
        *start = *end = e->caret;
        return F_RET_NSELECTING;
    }
    *start = e->sel_start;
    *end = e->sel_end;
    return F_RET_OK;
}

int FootyGetCaretLine(int id)
{
    int pos;
    EDITOR(id);
    return line_of(e, e->caret, &pos);
}

int FootyGetCaretPos(int id)
{
    int pos;
    EDITOR(id);
    line_of(e, e->caret, &pos);
    return pos;
}

static int move_caret(int id, Editor *e, int line, int pos)
{
    int start, len;
    if (!line_at(e, line, &start, &len))
        return F_RET_OVER_LINE;
    set_sel(id, e, 0, 0);
    set_caret(id, e, start + clamp(pos, len));
    return F_RET_OK;
}

int FootySetCaretLine(int id, int line)
{
    int pos;
    EDITOR(id);
    line_of(e, e->caret, &pos);
    return move_caret(id, e, line, pos);
}

int FootySetCaretPos(int id, int pos)
{
    int at;
    EDITOR(id);
    return move_caret(id, e, line_of(e, e->caret, &at), pos);
}

int FootySetMark(int id, int line, int mark, int redraw)
{
    EDITOR(id);
    if (line < 0 || line >= FootyGetLines(id))
        return F_RET_OVER_LINE;
    if (line >= e->nmarks) {
        e->marks = realloc(e->marks, (line + 1) * sizeof *e->marks);
        memset(e->marks + e->nmarks, 0, (line + 1 - e->nmarks) * sizeof *e->marks);
        e->nmarks = line + 1;
    }
    e->marks[line] = mark;
    (void)redraw;
    return F_RET_OK;
}

int FootyGetMark(int id, int line)
{
    EDITOR(id);
    if (line < 0 || line >= FootyGetLines(id))
        return F_RET_OVER_LINE;
    return line < e->nmarks ? e->marks[line] : 0;
}

int FootySetHighlight(int id, const char *word, int bs, int redraw)
{
    EDITOR(id);
    free(e->highlight);
    e->highlight = dup_n(word, strlen(word));
    (void)bs; (void)redraw;
    return F_RET_OK;
}

int FootyAddEmphasis(int id, const char *word1, const char *word2, int type, int color,
                     int status, int level, int plevel)
{
    EDITOR(id);
    e->emphasis++;
    (void)word1; (void)word2; (void)type; (void)color; (void)status; (void)level; (void)plevel;
    return F_RET_OK;
}

int FootyResetEmphasis(int id, int redraw)
{
    EDITOR(id);
    e->emphasis = 0;
    (void)redraw;
    return F_RET_OK;
}

int FootySetFont(int id, const char *name, int point, int redraw)
{
    EDITOR(id);
    strncpy(e->font, name, LF_FACESIZE - 1);
    e->point = point;
    (void)redraw;
    return F_RET_OK;
}

int FootyFontDialog(int id, char *name, int redraw)
{
    int point = pick_point;
    EDITOR(id);
    if (point < 0)
        return F_RET_CANCELED;
    pick_point = -1;
    strcpy(name, pick_font);
    FootySetFont(id, pick_font, point, redraw);
    return point;
}

/* Keeps v in slot obj of an array of n. */
static int keep(int *at, int n, int obj, int v)
{
    if (obj < 0 || obj >= n)
        return F_RET_FAILED;
    at[obj] = v;
    return F_RET_OK;
}

int FootySetColor(int id, int obj, int color, int redraw)
{
    EDITOR(id);
    (void)redraw;
    return keep(e->colors, SET_COLORS, obj, color);
}

int FootySetMarkVisible(int id, int obj, int visible, int redraw)
{
    EDITOR(id);
    (void)redraw;
    return keep(e->markvisible, MARK_TYPES, obj, visible);
}

int FootySetMetrics(int id, int obj, int num, int redraw)
{
    EDITOR(id);
    (void)redraw;
    if (obj == F_SM_INSERTMODE) {
        num = num == 0 || num == 1 ? num : !e->metrics[obj];
        if (num != e->metrics[obj] && e->on_ins)
            e->on_ins(id, e->p_ins, num);
    }
    return keep(e->metrics, SET_METRICS, obj, num);
}

/* Font sizes in pixels at 96 dots an inch, a half-width character half as wide as high. */
int FootyGetMetrics(int id, int obj)
{
    int pos, line, height;
    EDITOR(id);
    height = (e->point * 96 + 36) / 72;
    line = line_of(e, e->caret, &pos);
    switch (obj) {
    case F_GM_FONTWIDTH: return height / 2;
    case F_GM_FONTHEIGHT: return height;
    case F_GM_UNDOREM: return e->undo.n;
    case F_GM_REDOREM: return e->redo.n;
    case F_GM_CARETPOS_X: return pos * (height / 2);
    case F_GM_CARETPOS_Y: return line * height;
    }
    return F_RET_FAILED;
}

int FootyWriteEnable(int id, int enable) { EDITOR(id); e->writable = enable != 0; return F_RET_OK; }

int FootySetLapel(int id, int lapel, int jpn, int redraw)
{
    EDITOR(id);
    e->lapel = lapel;
    e->jpn = jpn;
    (void)redraw;
    return F_RET_OK;
}

#define EVENT(name, type, func, param) \
    int name(int id, type f, void *p) { EDITOR(id); e->func = f; e->param = p; return F_RET_OK; }
EVENT(FootyEventCaretMove, FuncStatus, on_caret, p_caret)
EVENT(FootyEventSelChange, FuncPlain, on_sel, p_sel)
EVENT(FootyEventInsChange, FuncStatus, on_ins, p_ins)
EVENT(FootyEventChange, FuncStatus, on_change, p_change)
EVENT(FootyEventContextMenu, FuncPlain, on_context, p_context)
EVENT(FootyEventMouseMove, FuncStatus, on_mouse, p_mouse)

int StubRightClick(int id)
{
    EDITOR(id);
    if (e->on_context)
        e->on_context(id, e->p_context);
    return F_RET_OK;
}

int StubMouseMove(int id, int status)
{
    EDITOR(id);
    if (e->on_mouse)
        e->on_mouse(id, e->p_mouse, status);
    return F_RET_OK;
}

int StubPickFont(const char *name, int point)
{
    strncpy(pick_font, name, LF_FACESIZE - 1);
    pick_point = point;
    return F_RET_OK;
}
