/* Stand-in for the one kernel32 function ComputerMOT calls, built into libkernel32.so
   beside ComputerMOT.exe. It keeps nothing awake; it reports the flags it gets. */
#include <stdio.h>

unsigned int SetThreadExecutionState(unsigned int esFlags)
{
    printf("SetThreadExecutionState 0x%08x\n", esFlags);
    fflush(stdout);
    return 0;
}
