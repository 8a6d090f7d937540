/* Stand-in for Windows' advapi32.dll, a plain sign-in stand-in: LogonUser gives the uid of the
   named local account as the token (no password is checked) and fails for an unknown account;
   DuplicateToken copies the token. Mono's WindowsIdentity takes such a token as a uid. Built
   as libadvapi32.so by stubs/setup.sh. */
#include <pwd.h>
#include <stddef.h>
#include <stdint.h>

int LogonUser(const char *user, const char *domain, const char *password, int type, int provider, intptr_t *token)
{
    struct passwd *pw = user ? getpwnam(user) : NULL;
    if (pw == NULL)
        return 0;
    *token = (intptr_t)pw->pw_uid;
    return 1;
}

int DuplicateToken(intptr_t existing, int level, intptr_t *duplicate)
{
    *duplicate = existing;
    return 1;
}
