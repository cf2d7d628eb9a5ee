/* Stand-in for the panel's Windows CE coredll.dll, built as libcoredll.so beside WebInterface.exe.
 * It only reports the call: SetSystemTime prints the time it received and leaves the machine's
 * clock alone. */
#include <stdio.h>

typedef struct {
    unsigned short wYear, wMonth, wDayOfWeek, wDay, wHour, wMinute, wSecond, wMilliseconds;
} SYSTEMTIME;

int SetSystemTime(const SYSTEMTIME *time)
{
    printf("SetSystemTime %04u-%02u-%02u %02u:%02u:%02u.%03u\n", time->wYear, time->wMonth, time->wDay,
           time->wHour, time->wMinute, time->wSecond, time->wMilliseconds);
    fflush(stdout);
    return 1;
}
