/*
 * Stand-in for the handheld's operating system (coredll.dll and toolhelp.dll), which this machine
 * lacks. Built into libcoredll.so and libtoolhelp.so beside the assemblies that call them; Mono maps
 * "coredll.dll" to libcoredll.so. Only the exports the libraries call:
 * - registry: keys and values kept in one text file, COREDLL_REGISTRY or registry.txt beside this library;
 * - clock: this machine's local time; SetLocalTime keeps an offset for the rest of the process;
 * - windows: the windows of this machine's X server (DISPLAY), X window ids as handles;
 * - processes: read from /proc;
 * - device: power from /sys/class/power_supply (or COREDLL_POWER_SUPPLY), uptime ticks, the terminal
 *   bell; there is no device to reset.
 * Strings arrive as UTF-8 char* (the declarations are Ansi).
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <dlfcn.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/time.h>
#include <time.h>
#include <unistd.h>
#include <X11/Xlib.h>
#include <X11/Xatom.h>
#include <X11/Xutil.h>

typedef unsigned int u32;

/* ---------- registry ---------- */

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_INVALID_HANDLE 6
#define ERROR_INVALID_PARAMETER 87
#define ERROR_MORE_DATA 234
#define ERROR_NO_MORE_ITEMS 259

typedef struct { char key[1024]; char name[256]; u32 type, len; unsigned char *data; } Value;

static char **keys; static int nkeys;
static Value *vals; static int nvals;
static char *handles[4096];

static const char *registry_path(void)
{
    static char path[4096];
    const char *env = getenv("COREDLL_REGISTRY");
    Dl_info info;
    if (env && *env) return env;
    if (dladdr((void *)registry_path, &info) && info.dli_fname) {
        snprintf(path, sizeof path, "%s", info.dli_fname);
        char *slash = strrchr(path, '/');
        if (slash) { strcpy(slash + 1, "registry.txt"); return path; }
    }
    return "registry.txt";
}

static void reg_free(void)
{
    for (int i = 0; i < nkeys; i++) free(keys[i]);
    for (int i = 0; i < nvals; i++) free(vals[i].data);
    free(keys); free(vals); keys = NULL; vals = NULL; nkeys = nvals = 0;
}

static int find_key(const char *path)
{
    for (int i = 0; i < nkeys; i++) if (strcasecmp(keys[i], path) == 0) return i;
    return -1;
}

static void add_key(const char *path)
{
    if (find_key(path) >= 0) return;
    keys = realloc(keys, sizeof(char *) * (nkeys + 1));
    keys[nkeys++] = strdup(path);
}

static int find_value(const char *key, const char *name)
{
    for (int i = 0; i < nvals; i++)
        if (strcasecmp(vals[i].key, key) == 0 && strcasecmp(vals[i].name, name ? name : "") == 0) return i;
    return -1;
}

/* File lines: "K<TAB>path" for a key, "V<TAB>path<TAB>name<TAB>type<TAB>hex bytes" for a value. */
static void reg_load(void)
{
    char line[70000];
    FILE *f = fopen(registry_path(), "r");
    reg_free();
    for (int r = 0; r < 4; r++) { char root[16]; sprintf(root, "%08X", 0x80000000u + r); add_key(root); }
    if (!f) return;
    while (fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        char *fields[5] = {0}; int n = 0;
        for (char *p = line; n < 5; ) { fields[n++] = p; p = strchr(p, '\t'); if (!p) break; *p++ = 0; }
        if (n >= 2 && strcmp(fields[0], "K") == 0) add_key(fields[1]);
        else if (n == 5 && strcmp(fields[0], "V") == 0) {
            vals = realloc(vals, sizeof(Value) * (nvals + 1));
            Value *v = &vals[nvals++];
            snprintf(v->key, sizeof v->key, "%s", fields[1]);
            snprintf(v->name, sizeof v->name, "%s", fields[2]);
            v->type = (u32)strtoul(fields[3], NULL, 10);
            v->len = (u32)(strlen(fields[4]) / 2);
            v->data = malloc(v->len + 1);
            for (u32 i = 0; i < v->len; i++) sscanf(fields[4] + 2 * i, "%2hhx", &v->data[i]);
        }
    }
    fclose(f);
}

static void reg_save(void)
{
    FILE *f = fopen(registry_path(), "w");
    if (!f) return;
    for (int i = 0; i < nkeys; i++) fprintf(f, "K\t%s\n", keys[i]);
    for (int i = 0; i < nvals; i++) {
        fprintf(f, "V\t%s\t%s\t%u\t", vals[i].key, vals[i].name, vals[i].type);
        for (u32 j = 0; j < vals[i].len; j++) fprintf(f, "%02x", vals[i].data[j]);
        fputc('\n', f);
    }
    fclose(f);
}

/* The full path of an open key handle, or NULL. */
static const char *key_of(u32 h)
{
    static char root[16];
    if (h >= 0x80000000u && h <= 0x80000003u) { sprintf(root, "%08X", h); return root; }
    if (h >= 0x1000 && h < 0x1000 + 4096) return handles[h - 0x1000];
    return NULL;
}

static u32 new_handle(const char *path)
{
    for (int i = 0; i < 4096; i++)
        if (!handles[i]) { handles[i] = strdup(path); return 0x1000 + i; }
    return 0;
}

static void join(char *out, size_t size, const char *base, const char *sub)
{
    while (sub && *sub == '\\') sub++;
    if (sub && *sub) snprintf(out, size, "%s\\%s", base, sub); else snprintf(out, size, "%s", base);
    size_t n = strlen(out);
    while (n && out[n - 1] == '\\') out[--n] = 0;
}

int RegOpenKeyEx(u32 hKey, const char *sub, int options, int sam, u32 *result)
{
    char path[1024];
    const char *base = key_of(hKey);
    if (!base) return ERROR_INVALID_HANDLE;
    reg_load();
    join(path, sizeof path, base, sub);
    if (find_key(path) < 0) return ERROR_FILE_NOT_FOUND;
    *result = new_handle(path);
    return 0;
}

int RegCreateKeyEx(u32 hKey, const char *sub, int reserved, const char *cls, int options, int sam,
                   void *security, u32 *result, int *disposition)
{
    char path[1024];
    const char *base = key_of(hKey);
    if (!base) return ERROR_INVALID_HANDLE;
    reg_load();
    join(path, sizeof path, base, sub);
    int existed = find_key(path) >= 0;
    for (char *p = path + strlen(base) + 1; (p = strchr(p, '\\')); p++) { *p = 0; add_key(path); *p = '\\'; }
    add_key(path);
    reg_save();
    *result = new_handle(path);
    if (disposition) *disposition = existed ? 2 : 1;
    return 0;
}

int RegCloseKey(u32 hKey)
{
    if (hKey >= 0x80000000u && hKey <= 0x80000003u) return 0;
    if (!key_of(hKey)) return ERROR_INVALID_HANDLE;
    free(handles[hKey - 0x1000]);
    handles[hKey - 0x1000] = NULL;
    return 0;
}

/* Index of the n-th direct subkey of path, or -1. */
static int nth_child(const char *path, int n)
{
    size_t len = strlen(path);
    for (int i = 0; i < nkeys; i++)
        if (strncasecmp(keys[i], path, len) == 0 && keys[i][len] == '\\' && !strchr(keys[i] + len + 1, '\\'))
            if (n-- == 0) return i;
    return -1;
}

static int nth_value(const char *path, int n)
{
    for (int i = 0; i < nvals; i++)
        if (strcasecmp(vals[i].key, path) == 0 && n-- == 0) return i;
    return -1;
}

static int copy_name(const char *name, char *out, int *len)
{
    int n = (int)strlen(name);
    if (n + 1 > *len) return ERROR_MORE_DATA;
    memcpy(out, name, n + 1);
    *len = n;
    return 0;
}

int RegEnumKeyEx(u32 hKey, int index, char *name, int *len, int reserved, void *cls, int clsLen, int ft)
{
    const char *path = key_of(hKey);
    if (!path) return ERROR_INVALID_HANDLE;
    reg_load();
    int i = nth_child(path, index);
    if (i < 0) return ERROR_NO_MORE_ITEMS;
    return copy_name(strrchr(keys[i], '\\') + 1, name, len);
}

int RegEnumValue(u32 hKey, int index, char *name, int *len, int reserved, int type, void *data, int dataLen)
{
    const char *path = key_of(hKey);
    if (!path) return ERROR_INVALID_HANDLE;
    reg_load();
    int i = nth_value(path, index);
    if (i < 0) return ERROR_NO_MORE_ITEMS;
    return copy_name(vals[i].name, name, len);
}

int RegQueryInfoKey(u32 hKey, char *cls, int *clsLen, int reserved, int *subKeys, int *maxSubKeyLen,
                    int *maxClassLen, int *values, int *maxValueNameLen, int *maxValueLen, int sd, int ft)
{
    const char *path = key_of(hKey);
    if (!path) return ERROR_INVALID_HANDLE;
    reg_load();
    int n = 0, longest = 0;
    for (int i; (i = nth_child(path, n)) >= 0; n++)
        if ((int)strlen(strrchr(keys[i], '\\') + 1) > longest) longest = (int)strlen(strrchr(keys[i], '\\') + 1);
    *subKeys = n; *maxSubKeyLen = longest; *maxClassLen = 0;
    n = 0; longest = 0; int biggest = 0;
    for (int i; (i = nth_value(path, n)) >= 0; n++) {
        if ((int)strlen(vals[i].name) > longest) longest = (int)strlen(vals[i].name);
        if ((int)vals[i].len > biggest) biggest = (int)vals[i].len;
    }
    *values = n; *maxValueNameLen = longest; *maxValueLen = biggest;
    if (cls && clsLen && *clsLen > 0) cls[0] = 0;
    if (clsLen) *clsLen = 0;
    return 0;
}

int RegQueryValueEx(u32 hKey, const char *name, int reserved, u32 *type, unsigned char *data, int *len)
{
    const char *path = key_of(hKey);
    if (!path) return ERROR_INVALID_HANDLE;
    reg_load();
    int i = find_value(path, name);
    if (i < 0) return ERROR_INVALID_PARAMETER;
    if (type) *type = vals[i].type;
    if (data) {
        if (*len < (int)vals[i].len) { *len = (int)vals[i].len; return ERROR_MORE_DATA; }
        memcpy(data, vals[i].data, vals[i].len);
    }
    *len = (int)vals[i].len;
    return 0;
}

int RegSetValueExW(u32 hKey, const char *name, int reserved, u32 type, const unsigned char *data, int len)
{
    const char *path = key_of(hKey);
    if (!path) return ERROR_INVALID_HANDLE;
    reg_load();
    int i = find_value(path, name);
    if (i < 0) {
        vals = realloc(vals, sizeof(Value) * (nvals + 1));
        i = nvals++;
        snprintf(vals[i].key, sizeof vals[i].key, "%s", path);
        snprintf(vals[i].name, sizeof vals[i].name, "%s", name ? name : "");
        vals[i].data = NULL;
    }
    free(vals[i].data);
    vals[i].type = type;
    vals[i].len = len > 0 ? (u32)len : 0;
    vals[i].data = malloc(vals[i].len + 1);
    if (len > 0) memcpy(vals[i].data, data, len);
    reg_save();
    return 0;
}

int RegDeleteValue(u32 hKey, const char *name)
{
    const char *path = key_of(hKey);
    if (!path) return ERROR_INVALID_HANDLE;
    reg_load();
    int i = find_value(path, name);
    if (i < 0) return ERROR_INVALID_PARAMETER;
    free(vals[i].data);
    vals[i] = vals[--nvals];
    reg_save();
    return 0;
}

/* Deletes the key and everything under it. */
int RegDeleteKey(u32 hKey, const char *sub)
{
    char path[1024];
    const char *base = key_of(hKey);
    if (!base) return ERROR_INVALID_HANDLE;
    reg_load();
    join(path, sizeof path, base, sub);
    if (!sub || !*sub || find_key(path) < 0) return ERROR_FILE_NOT_FOUND;
    size_t len = strlen(path);
    for (int i = nkeys - 1; i >= 0; i--)
        if (strncasecmp(keys[i], path, len) == 0 && (keys[i][len] == 0 || keys[i][len] == '\\')) {
            free(keys[i]); keys[i] = keys[--nkeys];
        }
    for (int i = nvals - 1; i >= 0; i--)
        if (strncasecmp(vals[i].key, path, len) == 0 && (vals[i].key[len] == 0 || vals[i].key[len] == '\\')) {
            free(vals[i].data); vals[i] = vals[--nvals];
        }
    reg_save();
    return 0;
}

/* ---------- clock ---------- */

typedef struct { short year, month, dayOfWeek, day, hour, minute, second, ms; } SYSTEMTIME;
static double clock_offset; /* seconds added to this machine's time */

int GetLocalTime(SYSTEMTIME *st)
{
    struct timeval tv; struct tm tm;
    gettimeofday(&tv, NULL);
    double now = tv.tv_sec + tv.tv_usec / 1e6 + clock_offset;
    time_t secs = (time_t)now;
    localtime_r(&secs, &tm);
    st->year = (short)(tm.tm_year + 1900); st->month = (short)(tm.tm_mon + 1); st->dayOfWeek = (short)tm.tm_wday;
    st->day = (short)tm.tm_mday; st->hour = (short)tm.tm_hour; st->minute = (short)tm.tm_min;
    st->second = (short)tm.tm_sec; st->ms = (short)((now - (double)secs) * 1000);
    return 1;
}

int SetLocalTime(const SYSTEMTIME *st)
{
    struct timeval tv; struct tm tm = {0};
    tm.tm_year = st->year - 1900; tm.tm_mon = st->month - 1; tm.tm_mday = st->day;
    tm.tm_hour = st->hour; tm.tm_min = st->minute; tm.tm_sec = st->second; tm.tm_isdst = -1;
    time_t wanted = mktime(&tm);
    if (wanted == (time_t)-1) return 0;
    gettimeofday(&tv, NULL);
    clock_offset = (double)wanted + st->ms / 1000.0 - (tv.tv_sec + tv.tv_usec / 1e6);
    return 1;
}

/* ---------- windows ---------- */

static Display *dpy;
static int x_failed;
static XErrorHandler previous_handler;

static int on_x_error(Display *d, XErrorEvent *e)
{
    if (d == dpy) { x_failed = 1; return 0; }
    return previous_handler ? previous_handler(d, e) : 0;
}

static Display *display(void)
{
    if (!dpy && getenv("DISPLAY")) {
        XInitThreads();
        dpy = XOpenDisplay(NULL);
        if (dpy) previous_handler = XSetErrorHandler(on_x_error);
    }
    x_failed = 0;
    return dpy;
}

/* Flushes the requests and tells whether any of them failed. */
static int x_ok(void)
{
    XSync(dpy, False);
    return !x_failed;
}

static int window_title(Window w, char *out, int size)
{
    Atom type; int format; unsigned long n, after; unsigned char *prop = NULL;
    out[0] = 0;
    if (XGetWindowProperty(dpy, w, XInternAtom(dpy, "_NET_WM_NAME", False), 0, 4096, False,
                           XInternAtom(dpy, "UTF8_STRING", False), &type, &format, &n, &after, &prop) == Success && prop && n) {
        snprintf(out, size, "%s", (char *)prop);
        XFree(prop);
        return 1;
    }
    if (prop) XFree(prop);
    char *name = NULL;
    if (XFetchName(dpy, w, &name) && name) { snprintf(out, size, "%s", name); XFree(name); return 1; }
    return 0;
}

/* The WM_CLASS class where the window sets one, else its X window class. */
static int window_class(Window w, char *out, int size)
{
    XClassHint hint = {0};
    XWindowAttributes a;
    out[0] = 0;
    if (!XGetClassHint(dpy, w, &hint)) {
        if (!XGetWindowAttributes(dpy, w, &a)) return 0;
        snprintf(out, size, "%s", a.class == InputOnly ? "InputOnly" : "InputOutput");
        return 1;
    }
    snprintf(out, size, "%s", hint.res_class ? hint.res_class : (hint.res_name ? hint.res_name : ""));
    if (hint.res_name) XFree(hint.res_name);
    if (hint.res_class) XFree(hint.res_class);
    return 1;
}

/* Children bottom to top, as XQueryTree gives them; the caller frees. */
static Window *children(Window w, unsigned *n, Window *parent)
{
    Window root, par, *kids = NULL;
    if (!XQueryTree(dpy, w, &root, &par, &kids, n)) { *n = 0; return NULL; }
    if (parent) *parent = par;
    return kids;
}

u32 FindWindow(const char *cls, const char *title)
{
    if (!display()) return 0;
    unsigned n; u32 found = 0;
    Window *kids = children(DefaultRootWindow(dpy), &n, NULL);
    for (int i = (int)n - 1; i >= 0 && !found; i--) { /* topmost first */
        char text[1024];
        if (title && (!window_title(kids[i], text, sizeof text) || strcmp(text, title) != 0)) continue;
        if (cls && (!window_class(kids[i], text, sizeof text) || strcmp(text, cls) != 0)) continue;
        found = (u32)kids[i];
    }
    if (kids) XFree(kids);
    return found;
}

int GetWindowText(u32 hwnd, char *buf, int max)
{
    char text[4096];
    if (!display() || max <= 0) return 0;
    window_title(hwnd, text, sizeof text);
    if (!x_ok()) return 0;
    snprintf(buf, max, "%s", text);
    return (int)strlen(buf);
}

int SetWindowText(u32 hwnd, const char *text, int len)
{
    if (!display()) return 0;
    XStoreName(dpy, hwnd, text);
    XChangeProperty(dpy, hwnd, XInternAtom(dpy, "_NET_WM_NAME", False), XInternAtom(dpy, "UTF8_STRING", False),
                    8, PropModeReplace, (const unsigned char *)text, (int)strlen(text));
    return x_ok();
}

int GetClassName(u32 hwnd, char *buf, int max)
{
    char text[1024];
    if (!display() || max <= 0) return 0;
    window_class(hwnd, text, sizeof text);
    if (!x_ok()) return 0;
    snprintf(buf, max, "%s", text);
    return (int)strlen(buf);
}

int GetWindow(u32 hwnd, int cmd)
{
    if (!display()) return 0;
    unsigned n; Window parent = 0, result = 0;
    if (cmd == 5) { /* GW_CHILD: the topmost child */
        Window *kids = children(hwnd, &n, NULL);
        if (n) result = kids[n - 1];
        if (kids) XFree(kids);
        return x_ok() ? (int)result : 0;
    }
    Window *self = children(hwnd, &n, &parent);
    if (self) XFree(self);
    if (!parent || !x_ok()) return 0;
    Window *kids = children(parent, &n, NULL);
    for (unsigned i = 0; i < n; i++) {
        if (cmd == 0) { result = kids[n - 1]; break; }          /* GW_HWNDFIRST */
        if (cmd == 1) { result = kids[0]; break; }              /* GW_HWNDLAST */
        if (kids[i] == hwnd) {
            if (cmd == 2 && i > 0) result = kids[i - 1];        /* GW_HWNDNEXT: the one below */
            if (cmd == 3 && i + 1 < n) result = kids[i + 1];    /* GW_HWNDPREV: the one above */
            break;
        }
    }
    if (kids) XFree(kids);
    return (int)result;
}

u32 GetParent(u32 hwnd)
{
    if (!display()) return 0;
    unsigned n; Window parent = 0;
    Window *kids = children(hwnd, &n, &parent);
    if (kids) XFree(kids);
    if (!x_ok() || parent == DefaultRootWindow(dpy)) return 0;
    return (u32)parent;
}

int IsWindow(u32 hwnd)
{
    XWindowAttributes a;
    if (!display() || !hwnd) return 0;
    return XGetWindowAttributes(dpy, hwnd, &a) && x_ok();
}

int IsWindowVisible(u32 hwnd)
{
    XWindowAttributes a;
    if (!display() || !hwnd) return 0;
    return XGetWindowAttributes(dpy, hwnd, &a) && x_ok() && a.map_state == IsViewable;
}

typedef struct { int left, top, right, bottom; } RECT;

int GetWindowRect(u32 hwnd, RECT *r)
{
    XWindowAttributes a; Window child; int x, y;
    if (!display() || !XGetWindowAttributes(dpy, hwnd, &a) || !x_ok()) return 0;
    XTranslateCoordinates(dpy, hwnd, DefaultRootWindow(dpy), 0, 0, &x, &y, &child);
    r->left = x - a.border_width; r->top = y - a.border_width;
    r->right = r->left + a.width + 2 * a.border_width; r->bottom = r->top + a.height + 2 * a.border_width;
    return x_ok();
}

int ShowWindow(u32 hwnd, int cmd)
{
    if (!display()) return 0;
    switch (cmd) {
    case 0: XUnmapWindow(dpy, hwnd); break;                                  /* SW_HIDE */
    case 6: XIconifyWindow(dpy, hwnd, DefaultScreen(dpy)); break;            /* SW_MINIMIZE */
    case 9: case 3: case 1: XMapRaised(dpy, hwnd); break;                    /* SW_RESTORE, MAXIMIZE, NORMAL */
    default: XMapWindow(dpy, hwnd); break;                                   /* SW_SHOW and the rest */
    }
    return x_ok();
}

int SetWindowPos(u32 hwnd, int after, int x, int y, int cx, int cy, int flags)
{
    if (!display()) return 0;
    if (!(flags & 2)) XMoveWindow(dpy, hwnd, x, y);                           /* SWP_NOMOVE */
    if (!(flags & 1) && cx > 0 && cy > 0) XResizeWindow(dpy, hwnd, cx, cy);  /* SWP_NOSIZE */
    if (!(flags & 4)) {                                                       /* SWP_NOZORDER */
        if (after == 0 || after == -1) XRaiseWindow(dpy, hwnd);              /* HWND_TOP, HWND_TOPMOST */
        else if (after == 1) XLowerWindow(dpy, hwnd);                        /* HWND_BOTTOM */
        else if (after != -2) {
            XWindowChanges c = {0}; c.sibling = (Window)(u32)after; c.stack_mode = Below;
            XConfigureWindow(dpy, hwnd, CWSibling | CWStackMode, &c);
        }
    }
    if (flags & 0x40) XMapWindow(dpy, hwnd);                                  /* SWP_SHOWWINDOW */
    if (flags & 0x80) XUnmapWindow(dpy, hwnd);                                /* SWP_HIDEWINDOW */
    return x_ok();
}

int SetForegroundWindow(u32 hwnd)
{
    if (!display()) return 0;
    XRaiseWindow(dpy, hwnd);
    XSetInputFocus(dpy, hwnd, RevertToParent, CurrentTime);
    return x_ok();
}

u32 GetActiveWindow(void)
{
    Window w; int revert; unsigned n; Window parent = 0;
    if (!display()) return 0;
    XGetInputFocus(dpy, &w, &revert);
    if (w == None || w == PointerRoot) return 0;
    while (w && w != DefaultRootWindow(dpy)) {
        Window *kids = children(w, &n, &parent);
        if (kids) XFree(kids);
        if (!x_ok()) return 0;
        if (parent == DefaultRootWindow(dpy)) return (u32)w;
        w = parent;
    }
    return 0;
}

/* Only WM_CLOSE can be carried to an X window: it is asked to close as a window manager asks. */
int PostMessage(u32 hwnd, int msg, int wParam, int lParam)
{
    if (!display() || msg != 0x10) return 0;
    XEvent e = {0};
    e.xclient.type = ClientMessage;
    e.xclient.window = hwnd;
    e.xclient.message_type = XInternAtom(dpy, "WM_PROTOCOLS", False);
    e.xclient.format = 32;
    e.xclient.data.l[0] = (long)XInternAtom(dpy, "WM_DELETE_WINDOW", False);
    e.xclient.data.l[1] = CurrentTime;
    XSendEvent(dpy, hwnd, False, NoEventMask, &e);
    return x_ok();
}

typedef struct { u32 hwnd; int index, value; } WindowLong;
static WindowLong longs[1024]; static int nlongs;

int GetWindowLongW(u32 hwnd, int index)
{
    if (!IsWindow(hwnd)) return 0;
    for (int i = 0; i < nlongs; i++) if (longs[i].hwnd == hwnd && longs[i].index == index) return longs[i].value;
    return 0;
}

int SetWindowLongW(u32 hwnd, int index, int value)
{
    if (!IsWindow(hwnd)) return 0;
    for (int i = 0; i < nlongs; i++)
        if (longs[i].hwnd == hwnd && longs[i].index == index) { int old = longs[i].value; longs[i].value = value; return old; }
    if (nlongs < 1024) longs[nlongs++] = (WindowLong){ hwnd, index, value };
    return 0;
}

/* ---------- processes (toolhelp.dll) ---------- */

typedef struct { int pid, ppid, threads; char name[64]; } Proc;
typedef struct { Proc *procs; int n, next; } Snapshot;
static Snapshot snapshots[64];

u32 CreateToolhelp32Snapshot(int flags, int pid)
{
    int s = 0;
    while (s < 64 && snapshots[s].procs) s++;
    if (s == 64) return (u32)-1;
    DIR *d = opendir("/proc");
    struct dirent *e;
    Snapshot *snap = &snapshots[s];
    snap->procs = malloc(sizeof(Proc)); snap->n = 0; snap->next = 0;
    while (d && (e = readdir(d))) {
        if (!isdigit((unsigned char)e->d_name[0])) continue;
        char path[300], line[256]; Proc p = {0};
        snprintf(path, sizeof path, "/proc/%s/status", e->d_name);
        FILE *f = fopen(path, "r");
        if (!f) continue;
        p.pid = atoi(e->d_name);
        while (fgets(line, sizeof line, f)) {
            if (!strncmp(line, "Name:", 5)) { sscanf(line + 5, " %63[^\n]", p.name); }
            else if (!strncmp(line, "PPid:", 5)) p.ppid = atoi(line + 5);
            else if (!strncmp(line, "Threads:", 8)) p.threads = atoi(line + 8);
        }
        fclose(f);
        snap->procs = realloc(snap->procs, sizeof(Proc) * (snap->n + 1));
        snap->procs[snap->n++] = p;
    }
    if (d) closedir(d);
    return 0x3000 + s;
}

static Snapshot *snapshot(u32 h)
{
    return h >= 0x3000 && h < 0x3000 + 64 && snapshots[h - 0x3000].procs ? &snapshots[h - 0x3000] : NULL;
}

/* Fills the 564-byte entry: id at 8, threads at 20, parent at 24, UTF-16 name at 36. */
static int fill_entry(Snapshot *s, unsigned char *pe)
{
    if (!s || s->next >= s->n) return 0;
    Proc *p = &s->procs[s->next++];
    memset(pe + 4, 0, 560);
    memcpy(pe + 4, &(int){1}, 4);
    memcpy(pe + 8, &p->pid, 4);
    memcpy(pe + 20, &p->threads, 4);
    memcpy(pe + 24, &p->ppid, 4);
    memcpy(pe + 28, &(int){8}, 4);
    for (int i = 0; p->name[i] && i < 120; i++) pe[36 + 2 * i] = (unsigned char)p->name[i];
    return 1;
}

int Process32First(u32 h, unsigned char *pe)
{
    Snapshot *s = snapshot(h);
    if (s) s->next = 0;
    return fill_entry(s, pe);
}

int Process32Next(u32 h, unsigned char *pe) { return fill_entry(snapshot(h), pe); }

int CloseToolhelp32Snapshot(u32 h)
{
    Snapshot *s = snapshot(h);
    if (!s) return 0;
    free(s->procs); s->procs = NULL;
    return 1;
}

/* A process handle is the process id. */
u32 OpenProcess(int access, int inherit, int pid)
{
    return pid > 0 && kill(pid, 0) == 0 ? (u32)pid : 0;
}

int TerminateProcess(u32 h, int code)
{
    return h && kill((pid_t)h, SIGKILL) == 0;
}

int CloseHandle(u32 h) { return h != 0; }

/* ---------- device ---------- */

/* SYSTEM_POWER_STATUS_EX: the main battery, then the backup battery. */
typedef struct {
    unsigned char acLine, flag, percent, reserved1; int lifeTime, fullLifeTime;
    unsigned char reserved2, backupFlag, backupPercent, reserved3; int backupLifeTime, backupFullLifeTime;
} SYSTEM_POWER_STATUS_EX;

static int read_small(const char *dir, const char *name, char *out, int size)
{
    char path[4096];
    snprintf(path, sizeof path, "%s/%s", dir, name);
    FILE *f = fopen(path, "r");
    if (!f) return 0;
    int ok = fgets(out, size, f) != NULL;
    fclose(f);
    out[strcspn(out, "\r\n")] = 0;
    return ok;
}

/* Reads the power supply each time, so fUpdate makes no difference here. */
int GetSystemPowerStatusEx(SYSTEM_POWER_STATUS_EX *ps, int fUpdate)
{
    (void)fUpdate;
    const char *root = getenv("COREDLL_POWER_SUPPLY");
    DIR *d = opendir(root && *root ? root : "/sys/class/power_supply");
    struct dirent *e;
    memset(ps, 0, sizeof *ps);
    ps->acLine = 255; ps->flag = 255; ps->percent = 255; ps->backupFlag = 255; ps->backupPercent = 255;
    ps->lifeTime = -1; ps->fullLifeTime = -1; ps->backupLifeTime = -1; ps->backupFullLifeTime = -1;
    while (d && (e = readdir(d))) {
        char dir[4096], type[64], text[64];
        if (e->d_name[0] == '.') continue;
        snprintf(dir, sizeof dir, "%s/%s", root && *root ? root : "/sys/class/power_supply", e->d_name);
        if (!read_small(dir, "type", type, sizeof type)) continue;
        if (!strcmp(type, "Mains") && read_small(dir, "online", text, sizeof text)) ps->acLine = atoi(text) ? 1 : 0;
        if (!strcmp(type, "Battery") && read_small(dir, "capacity", text, sizeof text)) {
            int pct = atoi(text);
            ps->percent = (unsigned char)pct;
            ps->flag = pct > 66 ? 1 : pct > 33 ? 0 : pct > 5 ? 2 : 4;
            if (read_small(dir, "status", text, sizeof text) && !strcmp(text, "Charging")) ps->flag |= 8;
        }
    }
    if (d) closedir(d);
    return 1;
}

u32 GetTickCount(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_BOOTTIME, &ts);
    return (u32)((unsigned long long)ts.tv_sec * 1000ULL + (unsigned long long)ts.tv_nsec / 1000000ULL);
}

int MessageBeep(int type)
{
    FILE *tty = fopen("/dev/tty", "w");
    fputc('\a', tty ? tty : stderr);
    if (tty) fclose(tty); else fflush(stderr);
    return 1;
}

int KernelIoControl(int code, void *in, int inSize, void *out, int outSize, int *returned)
{
    fprintf(stderr, "KernelIoControl(0x%08X): there is no device here; request logged only\n", (u32)code);
    if (returned) *returned = 0;
    return 1;
}

/* NULL gives this process's handle (its id); a name gives nonzero only when such a module is mapped. */
u32 GetModuleHandle(const char *name)
{
    if (!name) return (u32)getpid();
    FILE *f = fopen("/proc/self/maps", "r");
    char line[4096]; u32 found = 0;
    while (f && !found && fgets(line, sizeof line, f)) {
        char *path = strchr(line, '/');
        if (!path) continue;
        path[strcspn(path, "\n")] = 0;
        const char *base = strrchr(path, '/') + 1;
        if (strcasecmp(base, name) == 0) found = (u32)((strtoull(line, NULL, 16) >> 12) & 0x7fffffff) | 1;
    }
    if (f) fclose(f);
    return found;
}
