/* Stand-in for coredll, the Windows CE system library of the phone, which can't be had here.
 * It holds only the five functions that the programs call. The speaker, the scheduler and the
 * power manager are not there: each call prints one line saying what the phone would do. */
#include <stdio.h>
#include <string.h>
#include <unistd.h>

typedef struct {
    short year, month, dayOfWeek, day, hour, minute, second, milliseconds;
} SystemTime;

/* Names the clip; nonzero when the file exists, backslashes read as slashes. */
int PlaySound(const char *file, void *hmod, int flags)
{
    char path[4096];
    size_t i;

    (void)hmod;
    (void)flags;
    if (file == NULL)
        return 0;
    for (i = 0; file[i] != '\0' && i < sizeof path - 1; i++)
        path[i] = file[i] == '\\' ? '/' : file[i];
    path[i] = '\0';
    printf("PlaySound %s\n", file);
    fflush(stdout);
    return access(path, F_OK) == 0;
}

/* Books the app; nothing is launched. */
int CeRunAppAtTime(const char *app, const SystemTime *time)
{
    printf("CeRunAppAtTime %s %04d-%02d-%02d %02d:%02d:%02d\n", app, time->year, time->month,
           time->day, time->hour, time->minute, time->second);
    fflush(stdout);
    return 1;
}

void *SetPowerRequirement(const char *device, int deviceState, int deviceFlags, void *systemState,
                          int stateFlags)
{
    printf("SetPowerRequirement %s %d %d %p %d\n", device, deviceState, deviceFlags, systemState,
           stateFlags);
    fflush(stdout);
    return (void *)1;
}

int ReleasePowerRequirement(void *handle)
{
    printf("ReleasePowerRequirement %p\n", handle);
    fflush(stdout);
    return 0;
}

int PowerPolicyNotify(int powerMode, int flags)
{
    printf("PowerPolicyNotify %d %d\n", powerMode, flags);
    fflush(stdout);
    return 1;
}
