/* Stand-in for the Windows user32/gdi32 calls of the export (GetDC, ReleaseDC, GetDeviceCaps,
   SystemParametersInfo): a 96 dpi screen and a font smoothing setting kept for the process. */
#define SPI_GETFONTSMOOTHING 74
#define SPI_SETFONTSMOOTHING 75
#define LOGPIXELSX 88
#define LOGPIXELSY 90
#define SCREEN_DC 0x5C

static unsigned int font_smoothing = 1;
static int open_dcs = 0;

int GetDC(int hwnd) { (void)hwnd; open_dcs++; return SCREEN_DC; }
int ReleaseDC(int hwnd, int hdc) { (void)hwnd; if (hdc != SCREEN_DC || open_dcs == 0) return 0; open_dcs--; return 1; }
int GetDeviceCaps(int hdc, int index) {
    if (hdc != SCREEN_DC || open_dcs == 0) return 0;
    return (index == LOGPIXELSX || index == LOGPIXELSY) ? 96 : 0;
}
int SystemParametersInfo(unsigned int action, unsigned int param, unsigned int *pv, unsigned int winini) {
    (void)winini;
    if (action == SPI_GETFONTSMOOTHING && pv) { *pv = font_smoothing; return 1; }
    if (action == SPI_SETFONTSMOOTHING) { font_smoothing = param ? 1 : 0; return 1; }
    return 0;
}
/* Mono may look the Auto-charset names up with their A/W suffix. */
int SystemParametersInfoA(unsigned int a, unsigned int p, unsigned int *v, unsigned int w) { return SystemParametersInfo(a, p, v, w); }
int SystemParametersInfoW(unsigned int a, unsigned int p, unsigned int *v, unsigned int w) { return SystemParametersInfo(a, p, v, w); }
