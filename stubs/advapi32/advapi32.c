/* Stand-in for advapi32.dll's LogonUser, which is not on this machine. Built as libadvapi32.so,
 * it accepts a logon when the file named by the environment variable ADVAPI32_ACCOUNTS has the
 * line "domain\user:password"; domain and user are compared without regard to case, and an
 * empty domain and "." both mean this machine. The token it hands back is an open descriptor,
 * which CloseHandle (stubs/kernel32) closes. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <stdint.h>
#include <fcntl.h>

static const char *machine(const char *domain)
{
    return (domain == NULL || *domain == '\0') ? "." : domain;
}

int LogonUser(const char *user, const char *domain, const char *password,
              int logon_type, int logon_provider, intptr_t *token)
{
    const char *path = getenv("ADVAPI32_ACCOUNTS");
    FILE *file = path ? fopen(path, "r") : NULL;
    char line[1024];
    int ok = 0;

    (void)logon_type;
    (void)logon_provider;
    while (file && !ok && fgets(line, sizeof line, file)) {
        char *name, *pwd, *slash;
        line[strcspn(line, "\r\n")] = '\0';
        pwd = strchr(line, ':');
        slash = strchr(line, '\\');
        if (pwd == NULL || slash == NULL || slash > pwd)
            continue;
        *pwd++ = '\0';
        *slash = '\0';
        name = slash + 1;
        ok = strcasecmp(machine(line), machine(domain)) == 0 && strcasecmp(name, user) == 0
             && strcmp(pwd, password) == 0;
    }
    if (file)
        fclose(file);
    if (ok)
        *token = open("/dev/null", O_RDONLY);
    return ok;
}
