/* Stand-in for Windows' kernel32.dll SetThreadExecutionState, which Mono on Linux lacks.
   The run's AOVPNClient.exe.config maps the call here with a dllmap. It writes each call's flags
   as a line on stderr and returns the previous state, as the real call does on success. */
#include <stdio.h>

static unsigned int state = 0x80000000u; /* ES_CONTINUOUS: no requirement held */

unsigned int SetThreadExecutionState(unsigned int flags)
{
    unsigned int previous = state;
    state = flags;
    fprintf(stderr, "SetThreadExecutionState 0x%08X\n", flags);
    fflush(stderr);
    return previous;
}
