/* Stand-in for the Windows DLL Kernel32, built as libKernel32.so for Mono on non-Windows:
   only CloseHandle, which HillFiscal1.Dispose calls. */
#include <stdint.h>
#include <unistd.h>

int CloseHandle(void *handle)
{
    if (handle == 0)
        return 0;
    return close((int)(intptr_t)handle) == 0;
}
