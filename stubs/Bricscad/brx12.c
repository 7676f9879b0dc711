/* Stand-in for the CAD program's native brx12.dll: ads_queueexpr prints the expression that the
   host would queue and run, and answers RTNORM. Built as libbrx12.so. */
#include <stdio.h>

int ads_queueexpr(const char *expression)
{
    printf("%s\n", expression);
    fflush(stdout);
    return 5100;
}
