/* Stand-in for Sleep in Windows' kernel32.dll, which IcBox.Sleep imports and these machines
   lack. Built as kernel32.dll.so, the name under which .NET on Linux looks for "kernel32.dll". */
#include <time.h>

void Sleep(unsigned int milliseconds)
{
    struct timespec left = { milliseconds / 1000, (long)(milliseconds % 1000) * 1000000L };
    while (nanosleep(&left, &left) != 0)
        ;
}
