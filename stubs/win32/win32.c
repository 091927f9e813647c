/* Stand-in for the three Windows calls ExportToImage makes (user32 GetDC and ReleaseDC, gdi32
   GetDeviceCaps), mapped for Mono by ExportToImage.dll.config. The screen is the standard logical
   96 pixels per inch. */
#include <stdint.h>

#define LOGPIXELSX 88
#define LOGPIXELSY 90

intptr_t GetDC(intptr_t hwnd) { return hwnd ? hwnd : 1; }

int ReleaseDC(intptr_t hwnd, intptr_t hdc) { return hdc != 0; }

int GetDeviceCaps(intptr_t hdc, int index)
{
    return (index == LOGPIXELSX || index == LOGPIXELSY) ? 96 : 0;
}
