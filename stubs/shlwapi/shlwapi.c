/* Stand-in for StrCmpLogicalW in Windows' shlwapi.dll, which only Windows has. It compares two
   UTF-16 strings in the shell's order: runs of digits by their numeric value, other characters
   without regard to case; negative, zero or positive. SELVEDEX's LogicalStringComparer reaches it
   through DllImport("shlwapi.dll"), which finds it built as libshlwapi.dll.so. */
#include <stdint.h>
#include <wctype.h>

static int is_digit(uint16_t c) { return c >= '0' && c <= '9'; }

int StrCmpLogicalW(const uint16_t *x, const uint16_t *y)
{
    while (*x && *y) {
        if (is_digit(*x) && is_digit(*y)) {
            /* Leading zeros carry no value; then the longer run is the larger number, and runs
               of one length compare digit by digit. */
            while (*x == '0') x++;
            while (*y == '0') y++;
            const uint16_t *x_end = x, *y_end = y;
            while (is_digit(*x_end)) x_end++;
            while (is_digit(*y_end)) y_end++;
            if (x_end - x != y_end - y) return x_end - x < y_end - y ? -1 : 1;
            for (; x < x_end; x++, y++)
                if (*x != *y) return *x < *y ? -1 : 1;
            continue;
        }
        wint_t a = towlower(*x), b = towlower(*y);
        if (a != b) return a < b ? -1 : 1;
        x++;
        y++;
    }
    return *x ? 1 : *y ? -1 : 0;
}
