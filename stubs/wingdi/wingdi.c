/* Stand-in for the Windows desktop GDI calls that PDFsharp's GDI build (used by 001's CoWoReport) makes to
 * read a font's file when it embeds the font: user32 GetDC/ReleaseDC, gdi32 SelectObject, GetFontData and
 * DeleteObject. Only these are mapped here (out/mono.config); other gdi32 calls stay with libgdiplus.
 * Under Mono a font handle (System.Drawing.Font.ToHfont) is libgdiplus's GpFont. GetFontData looks up the
 * font's family and style in libgdiplus, asks fontconfig for the TrueType file that serves them best (PDFsharp
 * reads TrueType outlines only) and returns that file's bytes (table 0) or one of its tables. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <fontconfig/fontconfig.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define GDI_ERROR 0xFFFFFFFFu

typedef struct { void *font; } DC;

typedef int (*GetFamily_t)(void *font, void **family);
typedef int (*GetFamilyName_t)(void *family, uint16_t name[32], int lang);
typedef int (*GetFontStyle_t)(void *font, int *style);

void *GetDC(void *hwnd) { return calloc(1, sizeof(DC)); }

int ReleaseDC(void *hwnd, void *hdc) { free(hdc); return 1; }

void *SelectObject(void *hdc, void *obj) {
  DC *dc = hdc;
  void *old = dc->font;
  dc->font = obj;
  return old;
}

/* The font belongs to libgdiplus (Mono's Font.ToHfont); it is freed with the Font, not here. */
int DeleteObject(void *obj) { return 1; }

static void *gdiplus(const char *name) {
  static void *lib;
  if (!lib) lib = dlopen("libgdiplus.so.0", RTLD_LAZY);
  return lib ? dlsym(lib, name) : NULL;
}

/* The TrueType file for the libgdiplus font: family and style as libgdiplus resolved them. */
static int font_file(void *font, char *path, size_t len) {
  GetFamily_t getFamily = (GetFamily_t)gdiplus("GdipGetFamily");
  GetFamilyName_t getName = (GetFamilyName_t)gdiplus("GdipGetFamilyName");
  GetFontStyle_t getStyle = (GetFontStyle_t)gdiplus("GdipGetFontStyle");
  void *family = NULL;
  uint16_t wname[32] = {0};
  char name[32 * 3];
  int style = 0, i, n = 0;
  if (!font || !getFamily || !getName || !getStyle) return 0;
  if (getFamily(font, &family) != 0 || getName(family, wname, 0) != 0) return 0;
  getStyle(font, &style);
  for (i = 0; i < 32 && wname[i]; i++) name[n++] = wname[i] < 128 ? (char)wname[i] : '?';
  name[n] = 0;

  FcPattern *pat = FcPatternCreate();
  FcPatternAddString(pat, FC_FAMILY, (const FcChar8 *)name);
  FcPatternAddInteger(pat, FC_WEIGHT, (style & 1) ? FC_WEIGHT_BOLD : FC_WEIGHT_REGULAR);
  FcPatternAddInteger(pat, FC_SLANT, (style & 2) ? FC_SLANT_ITALIC : FC_SLANT_ROMAN);
  FcConfigSubstitute(NULL, pat, FcMatchPattern);
  FcDefaultSubstitute(pat);
  FcResult res;
  FcFontSet *set = FcFontSort(NULL, pat, FcFalse, NULL, &res);
  int found = 0;
  for (i = 0; set && i < set->nfont && !found; i++) {
    FcChar8 *format, *file;
    if (FcPatternGetString(set->fonts[i], FC_FONTFORMAT, 0, &format) == FcResultMatch &&
        strcmp((const char *)format, "TrueType") == 0 &&
        FcPatternGetString(set->fonts[i], FC_FILE, 0, &file) == FcResultMatch &&
        strstr((const char *)file, ".ttc") == NULL) {
      snprintf(path, len, "%s", (const char *)file);
      found = 1;
    }
  }
  if (set) FcFontSetDestroy(set);
  FcPatternDestroy(pat);
  return found;
}

static uint32_t be32(const unsigned char *p) { return (uint32_t)p[0] << 24 | p[1] << 16 | p[2] << 8 | p[3]; }

/* Like Windows: table 0 is the whole file, else the table with that tag (as a little-endian DWORD of its
 * four letters); with no buffer the size is returned; GDI_ERROR when there is no such font or table. */
uint32_t GetFontData(void *hdc, uint32_t table, uint32_t offset, void *buffer, uint32_t size) {
  DC *dc = hdc;
  char path[4096];
  if (!dc || !font_file(dc->font, path, sizeof path)) return GDI_ERROR;
  FILE *f = fopen(path, "rb");
  if (!f) return GDI_ERROR;
  fseek(f, 0, SEEK_END);
  long flen = ftell(f);
  unsigned char *data = malloc(flen);
  fseek(f, 0, SEEK_SET);
  if (!data || fread(data, 1, flen, f) != (size_t)flen) { fclose(f); free(data); return GDI_ERROR; }
  fclose(f);

  uint32_t start = 0, tlen = (uint32_t)flen;
  if (table != 0) {
    uint32_t tag = (table & 0xFF) << 24 | (table & 0xFF00) << 8 | (table >> 8 & 0xFF00) | table >> 24;
    int ntables = flen >= 12 ? data[4] << 8 | data[5] : 0, i, hit = 0;
    for (i = 0; i < ntables && 12 + 16 * (i + 1) <= flen && !hit; i++) {
      const unsigned char *rec = data + 12 + 16 * i;
      if (be32(rec) == tag) { start = be32(rec + 8); tlen = be32(rec + 12); hit = 1; }
    }
    if (!hit || (long)start + tlen > flen) { free(data); return GDI_ERROR; }
  }
  uint32_t ret;
  if (offset > tlen) ret = GDI_ERROR;
  else if (!buffer || size == 0) ret = tlen - offset;
  else {
    ret = tlen - offset < size ? tlen - offset : size;
    memcpy(buffer, data + start + offset, ret);
  }
  free(data);
  return ret;
}
