/* Stand-in for the Windows DLL USER32, built as libUSER32.so for Mono.
   The rich-edit renderer behind it is not rebuilt: EM_FORMATRANGE draws nothing and lays the
   characters out in fixed 120 by 240 twip cells (a 10-point character) to tell where the page
   ends; with a zero lParam it has no cached data to free. Every other message answers 0. */
#include <stdint.h>

#define EM_FORMATRANGE 0x439
#define CELL_WIDTH 120
#define CELL_HEIGHT 240

typedef struct { int32_t left, top, right, bottom; } RECT;
typedef struct { int32_t cpMin, cpMax; } CHARRANGE;
typedef struct { void *hdc, *hdcTarget; RECT rc, rcPage; CHARRANGE chrg; } FORMATRANGE;

intptr_t SendMessageA(void *hwnd, int32_t msg, intptr_t wParam, intptr_t lParam)
{
    if (msg != EM_FORMATRANGE || lParam == 0)
        return 0;
    const FORMATRANGE *fr = (const FORMATRANGE *)lParam;
    int64_t columns = (fr->rc.right - fr->rc.left) / CELL_WIDTH;
    int64_t rows = (fr->rc.bottom - fr->rc.top) / CELL_HEIGHT;
    int64_t next = fr->chrg.cpMin + (columns > 0 && rows > 0 ? columns * rows : 0);
    return next < fr->chrg.cpMax ? next : fr->chrg.cpMax;
}
