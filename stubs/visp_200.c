/* Replacement for VISP_200.DLL, a Windows DLL that can't be had: only the two members that the
   updater calls, TestDLL and ClrBuf. */
#include <string.h>

short TestDLL(void) { return 0; }

/* Fills cnt bytes of buf with dat. */
void ClrBuf(unsigned char *buf, int cnt, int dat) {
    if (cnt > 0) memset(buf, dat, (size_t)cnt);
}
