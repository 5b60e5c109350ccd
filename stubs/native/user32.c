/*
 * Stand-in for the user32 and kernel32 entry points that 005_WeighConsole calls
 * (GlobalHotKeyListener.vb, FConsole.vb, SethUsb.vb) and that Mono on Linux cannot load. Mapped
 * entry by entry (<dllentry>, names with a wc_ prefix) in WeighConsole.exe.config (005's
 * app.config). There is no Windows desktop here: a hotkey registers (no key press reaches it),
 * window calls find no window and do nothing, no key state is down or toggled and synthesized
 * keystrokes go nowhere, no beep sounds. GetShortPathName gives the Windows short (8.3) form of
 * an existing path, with backslashes, as the USB drive management needs it for file names.
 */
#include <stdint.h>
#include <string.h>
#include <ctype.h>
#include <sys/stat.h>

/* user32 */
int32_t wc_RegisterHotKey(void *hwnd, int32_t id, uint32_t modifiers, uint32_t vk) { return 1; }
int32_t wc_UnregisterHotKey(void *hwnd, int32_t id) { return 1; }
int16_t wc_GetKeyState(int32_t vk) { return 0; }
void *wc_FindWindow(void *class_name, const char *window_name) { return 0; }
void *wc_SendMessage(void *hwnd, int32_t msg, int32_t wparam, void *lparam) { return 0; }
int32_t wc_SetForegroundWindow(void *hwnd) { return 0; }
int32_t wc_BringWindowToTop(void *hwnd) { return 0; }
void wc_keybd_event(uint8_t vk, uint8_t scan, int32_t flags, int32_t extra) { }
int32_t wc_GetKeyboardLayout(int32_t thread_id) { return 0x04090409; } /* en-US */

/* MAPVK_VSC_TO_VK (1) for the US layout's scan codes that FConsole maps; 0 for no translation. */
int32_t wc_MapVirtualKeyEx(int32_t code, int32_t map_type, int32_t layout)
{
    static const struct { int scan, vk; } table[] = {
        {29, 0x11}, {42, 0x10}, {54, 0x10}, {56, 0x12}, {57, 0x20}, {58, 0x14}, {69, 0x90},
        {71, 0x24}, {72, 0x26}, {73, 0x21}, {74, 0x6D}, {75, 0x25}, {76, 0x0C}, {77, 0x27},
        {79, 0x23}, {80, 0x28}, {81, 0x22}, {82, 0x2D}, {83, 0x2E}};
    if (map_type != 1) return 0;
    for (unsigned i = 0; i < sizeof table / sizeof table[0]; i++)
        if (table[i].scan == code) return table[i].vk;
    return 0;
}

/* kernel32 */
int32_t wc_Beep(int32_t freq, int32_t duration) { return 1; }

static int fits_83(const char *s, size_t n)
{
    const char *dot = memchr(s, '.', n);
    size_t base = dot ? (size_t)(dot - s) : n, ext = dot ? n - base - 1 : 0;
    if (base < 1 || base > 8 || ext > 3 || (dot && memchr(dot + 1, '.', ext))) return 0;
    for (size_t i = 0; i < n; i++)
        if (s[i] == ' ' || strchr("+,;=[]", s[i])) return 0;
    return 1;
}

/* One path part in 8.3 form: kept when it fits, else NAME~1.EXT (upper case, no spaces). */
static size_t short_part(const char *s, size_t n, char *out)
{
    size_t o = 0, k = 0;
    const char *dot = 0;
    if (fits_83(s, n) || (n <= 2 && s[0] == '.')) { memcpy(out, s, n); return n; }
    for (size_t i = 0; i < n; i++) if (s[i] == '.') dot = s + i;
    if (dot == s) dot = 0;
    for (const char *p = s; p < (dot ? dot : s + n) && k < 6; p++)
        if (*p != ' ' && *p != '.') { out[o++] = strchr("+,;=[]", *p) ? '_' : (char)toupper((unsigned char)*p); k++; }
    out[o++] = '~'; out[o++] = '1';
    if (dot) {
        out[o++] = '.';
        for (const char *p = dot + 1, *e = s + n; p < e && p < dot + 4; p++)
            if (*p != ' ') out[o++] = (char)toupper((unsigned char)*p);
    }
    return o;
}

int32_t wc_GetShortPathName(const char *long_path, char *short_path, int32_t size)
{
    char buf[4096];
    size_t o = 0, n = strlen(long_path);
    struct stat st;
    if (n == 0 || n > 1024 || stat(long_path, &st) != 0) return 0;
    for (size_t i = 0; i < n;) {
        size_t j = i;
        while (j < n && long_path[j] != '/' && long_path[j] != '\\') j++;
        if (j > i) o += short_part(long_path + i, j - i, buf + o);
        if (j < n) buf[o++] = '\\';
        i = j + 1;
    }
    buf[o] = 0;
    if ((int32_t)o + 1 > size) return (int32_t)o + 1;
    memcpy(short_path, buf, o + 1);
    return (int32_t)o;
}
