/* Stand-in for the Win32 DLLs (user32, kernel32, oleacc) for WebRecPlay running under Mono on Linux. */
#include <pthread.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>
#include <sys/syscall.h>

#define SRV "Internet Explorer_Server"
#define L() pthread_mutex_lock(&mu)
#define U() pthread_mutex_unlock(&mu)
typedef unsigned int (*ufn)(void *);
typedef void (*cbfn)(int, int, int);
typedef struct { int h; char *text; void *doc; } Frame;

static pthread_mutex_t mu = PTHREAD_MUTEX_INITIALIZER;
static Frame *fr;                     /* frames in Z order, frontmost first */
static int nfr, cap, next_h = 0x10000, fg, focus, nmsg;
static char **msgs;
static volatile char keys[256];
static cbfn cb;

static void com(void *p, int slot) { if (p) ((ufn *)*(void **)p)[slot](p); }

/* Z index of h's frame; kind 0: h must be a frame, 1: a server, -1: either. Call locked. */
static int find(int h, int kind) {
  int k = h & 15, i;
  if (k > 1 || (kind >= 0 && k != kind)) return -1;
  for (i = 0; i < nfr; i++) if (fr[i].h == h - k) return i;
  return -1;
}

static int copy(const char *s, char *buf, int size) {
  int n = strlen(s);
  if (!buf || size <= 0) return 0;
  if (n > size - 1) n = size - 1;
  memcpy(buf, s, n); buf[n] = 0;
  return n;
}

static int settxt(int frame, const char *s) {
  char *n = strdup(s ? s : ""), *o = n;
  L(); int i = find(frame, 0);
  if (i >= 0) { o = fr[i].text; fr[i].text = n; }
  U(); free(o);
  return i >= 0;
}

static int gettxt(int frame, char *buf, int size) {
  L(); int i = find(frame, 0), n = i >= 0 ? copy(fr[i].text, buf, size) : 0;
  U(); return n;
}

static int setfg(int h, int any) {
  L(); int i = find(h, -1);
  if (i >= 0) { Frame f = fr[i]; memmove(fr + 1, fr, i * sizeof f); fr[0] = f; fg = f.h; }
  else if (any) fg = h;
  U(); return i >= 0;
}

static int get(int *p) { L(); int v = *p; U(); return v; }

static cbfn getcb(void) { L(); cbfn f = cb; U(); return f; }

int ws_create_frame(void) {
  L();
  if (nfr == cap) fr = realloc(fr, (cap = cap ? cap * 2 : 8) * sizeof *fr);
  memmove(fr + 1, fr, nfr++ * sizeof *fr);
  fr[0] = (Frame){ next_h, strdup(""), NULL };
  int h = next_h; next_h += 16;
  U(); return h;
}

void ws_destroy_frame(int frame) {
  void *doc = NULL; char *t = NULL;
  L(); int i = find(frame, 0);
  if (i >= 0) {
    doc = fr[i].doc; t = fr[i].text;
    memmove(fr + i, fr + i + 1, (--nfr - i) * sizeof *fr);
    if (fg == frame || fg == frame + 1) fg = 0;
    if (focus == frame || focus == frame + 1) focus = 0;
  }
  U(); free(t); com(doc, 2);
}

void ws_set_document(int server, void *punk) {
  void *old = punk;                   /* we own punk's reference: drop it if the server is unknown */
  L(); int i = find(server, 1);
  if (i >= 0) { old = fr[i].doc; fr[i].doc = punk; }
  U(); com(old, 2);
}

void ws_set_text(int frame, const char *bytes) { settxt(frame, bytes); }
int ws_get_text(int frame, char *buf, int size) { return gettxt(frame, buf, size); }
void ws_set_foreground(int frame) { setfg(frame, 1); }
void ws_set_focus(int hwnd) { L(); focus = hwnd; U(); }
void ws_set_key(int vk, int down) { if (vk >= 0 && vk < 256) keys[vk] = down != 0; }
void ws_set_callback(cbfn f) { L(); cb = f; U(); }

int FindWindowExA(int parent, int after, const char *cls, const char *title) {
  int r = 0, i;
  L();
  if (!parent) {
    i = after ? find(after, 0) + 1 : 0;   /* unknown `after`: nothing */
    if ((!after || i) && (!cls || !strcasecmp(cls, "IEFrame")))
      for (; i < nfr && !r; i++) if (!title || !strcmp(title, fr[i].text)) r = fr[i].h;
  } else if (find(parent, 0) >= 0 && !after && (!cls || !strcasecmp(cls, SRV)) && (!title || !*title))
    r = parent + 1;
  U(); return r;
}

int FindWindowA(const char *cls, const char *title) { return FindWindowExA(0, 0, cls, title); }

int EnumChildWindows(int parent, int (*f)(int, int), int lparam) {
  L(); int i = find(parent, 0); U();
  if (i >= 0 && f) f(parent + 1, lparam);
  return 1;
}

int GetClassNameA(int hwnd, char *buf, int max) {
  L(); int i = find(hwnd, -1); U();
  return i < 0 ? 0 : copy(hwnd & 15 ? SRV : "IEFrame", buf, max);
}

unsigned int RegisterWindowMessageA(const char *name) {
  int i = 0;
  if (!name) return 0;
  L();
  while (i < nmsg && strcasecmp(msgs[i], name)) i++;
  if (i == nmsg) { msgs = realloc(msgs, ++nmsg * sizeof *msgs); msgs[i] = strdup(name); }
  U(); return 0xC000 + i;
}

int SendMessageTimeoutA(intptr_t hwnd, int msg, int wparam, int lparam, int flags, int timeout, int *result) {
  int ok = 0, i = 0;
  L();
  while (i < nmsg && strcasecmp(msgs[i], "WM_HTML_GETOBJECT")) i++;
  if (i < nmsg && msg == 0xC000 + i && hwnd == (int)hwnd && (i = find((int)hwnd, 1)) >= 0 && fr[i].doc) ok = 1;
  U();
  if (result) *result = ok ? (int)hwnd : 0;
  return ok;
}

int ObjectFromLresult(int lresult, void *riid, int wparam, void **ppv) {
  L(); int i = find(lresult, 1); void *p = i >= 0 ? fr[i].doc : NULL; U();
  com(p, 1);
  if (ppv) *ppv = p;
  return p ? 0 : (int)0x80004005;
}

int SendMessageA(int hwnd, int msg, int wparam, char *lparam) {
  if (msg == 0x0D) return gettxt(hwnd, lparam, wparam);
  if (msg != 0x0C || !settxt(hwnd, lparam)) return 0;
  cbfn f = getcb();
  if (f) f(hwnd, msg, wparam);
  return 1;
}

int PostMessageA(int hwnd, int msg, int wparam, int lparam) {
  L(); int i = find(hwnd, -1); cbfn f = cb; U();
  if (i < 0) return 0;
  if (msg == 0x100 && (hwnd & 15) == 1 && f) f(hwnd, msg, wparam);
  return 1;
}

int SetWindowLongA(int hwnd, int index, int value) { return 0; }
int SetForegroundWindow(int hwnd) { return setfg(hwnd, 0); }
int GetForegroundWindow(void) { return get(&fg); }
int GetFocus(void) { return get(&focus); }
int GetParent(int hwnd) { L(); int i = find(hwnd, 1); U(); return i >= 0 ? hwnd - 1 : 0; }
short GetAsyncKeyState(int vk) { return vk >= 0 && vk < 256 && keys[vk] ? (short)0x8000 : 0; }
int AttachThreadInput(int idAttach, int idAttachTo, int attach) { return 1; }
int GetWindowThreadProcessId(int hwnd, int pid) { L(); int i = find(hwnd, -1); U(); return i >= 0; }
int GetCurrentThreadId(void) { return (int)syscall(SYS_gettid); }
