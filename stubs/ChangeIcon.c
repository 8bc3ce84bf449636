/* Stand-in for ChangeIcon.exe, the product's companion app, which is not part of this project. It is
   native so that Process.GetProcessesByName("ChangeIcon") finds it under Mono. It stays running until
   it is ended and does nothing else. */
#include <unistd.h>

int main(void)
{
    for (;;)
        pause();
}
