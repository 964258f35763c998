/* Stand-in for Kernel32's OutputDebugStringA, built as libKernel32.so, which Mono loads for
   "Kernel32": writes the program's debug trace to standard error. */
#include <stdio.h>

void OutputDebugStringA(const char *s)
{
    fputs(s, stderr);
}
