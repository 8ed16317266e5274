/* Stand-in for goimeserver.exe, the input-method server (not in this repository).
 * It does nothing and runs until it is ended, so the programs can find it in the
 * process list by its file name, end it and start it again. */
#include <unistd.h>

int main(void)
{
    for (;;)
        pause();
}
