/* Stand-in for Windows' secur32.dll: GetUserNameEx, built with gcc into libsecur32.so beside the program.
   NameDisplay (3) gives the full name of the account's passwd entry, else its login name. */
#include <pwd.h>
#include <string.h>
#include <unistd.h>

int GetUserNameEx(int format, char *buffer, int *size)
{
    struct passwd *pw = getpwuid(geteuid());
    if (pw == NULL || format != 3) return 0;
    const char *name = pw->pw_gecos;
    size_t length = name != NULL ? strcspn(name, ",") : 0;
    if (length == 0) { name = pw->pw_name; length = strlen(name); }
    if ((int)length + 1 > *size) { *size = (int)length + 1; return 0; }
    memcpy(buffer, name, length);
    buffer[length] = '\0';
    *size = (int)length;
    return 1;
}
