/*
 * Stand-in for gdi32's AddFontMemResourceEx, which 008_CalibrationTool calls (CaToolForm.vb) to make
 * its embedded display font usable by the text drawing of the process. Under Mono that drawing is
 * done by libgdiplus through fontconfig, so the font bytes are written to a file of their own and
 * added to fontconfig's current configuration as an application font (fontconfig is opened at run
 * time, so the build needs no extra library). Returns a handle (the file's name) and the number of
 * fonts in the buffer, or NULL when the font cannot be added. Mapped by the <dllmap> in
 * CalibrationTool.exe.config (008's app.config).
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <dlfcn.h>

static unsigned be32(const unsigned char *p) { return (unsigned)p[0] << 24 | p[1] << 16 | p[2] << 8 | p[3]; }

void *AddFontMemResourceEx(const void *pbFont, uint32_t cbFont, void *pdv, uint32_t *pcFonts)
{
    const unsigned char *font = pbFont;
    static void *fc;
    int (*add_file)(void *, const unsigned char *);
    char *name;
    FILE *f;
    (void)pdv;
    if (font == NULL || cbFont < 12 || pcFonts == NULL)
        return NULL;
    if (!fc && !(fc = dlopen("libfontconfig.so.1", RTLD_NOW)))
        return NULL;
    add_file = (int (*)(void *, const unsigned char *))dlsym(fc, "FcConfigAppFontAddFile");
    name = malloc(64);
    snprintf(name, 64, "%s/dallaza-font-%d-%p.ttf", getenv("TMPDIR") ? getenv("TMPDIR") : "/tmp", (int)getpid(), pbFont);
    if (!add_file || !(f = fopen(name, "wb")) || fwrite(font, 1, cbFont, f) != cbFont || fclose(f) != 0 || !add_file(NULL, (const unsigned char *)name)) {
        free(name);
        return NULL;
    }
    /* A TrueType collection ("ttcf") holds several fonts, counted in its header; any other file one. */
    *pcFonts = (font[0] == 't' && font[1] == 't' && font[2] == 'c' && font[3] == 'f') ? be32(font + 8) : 1;
    return name;
}
