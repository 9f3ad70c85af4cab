/* Stand-in for the Windows advapi32.dll: only GetUserNameA, which frmMain_Load calls through a
 * Declare. It gives the login name of the user running the program. Built as libadvapi32.so,
 * which Mono finds for "advapi32.dll" through LD_LIBRARY_PATH. */
#include <pwd.h>
#include <string.h>
#include <unistd.h>

int GetUserNameA(char *buffer, int *size)
{
    struct passwd *pw = getpwuid(geteuid());
    const char *name = pw ? pw->pw_name : "";
    int len = (int)strlen(name);

    if (len + 1 > *size) {
        *size = len + 1;
        return 0;
    }
    memcpy(buffer, name, len + 1);
    *size = len + 1;
    return 1;
}
