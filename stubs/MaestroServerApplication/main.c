/* Stand-in for MaestroServerApplication.exe, the server program that MaestroService keeps running.
 * The real server is not in this code base. This one only says that it runs and stays running
 * until its process is ended. It is a native program so that, under Mono, its process is named
 * after its own file (a managed one would be named "mono-sgen"), as the service's check expects. */
#include <stdio.h>
#include <unistd.h>

int main(void)
{
    printf("MaestroServerApplication stand-in running, process %d\n", (int)getpid());
    fflush(stdout);
    for (;;)
        pause();
}
