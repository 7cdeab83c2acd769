/* Stand-in for the maker's native Parser.dll, the Windows registration library, which can't be had
   here. Only CheckReg is called: registration can't be had, so it always refuses and registers nothing. */
#include <stdio.h>

void CheckReg(void)
{
    puts("RegCell: registration is not available here; nothing was registered.");
    fflush(stdout);
}
