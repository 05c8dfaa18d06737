/* Stand-in for Windows' user32, powrprof and advapi32 (the machine's power controls), built as
   libuser32.so, libpowrprof.so and libadvapi32.so where the OS is not Windows. Each function
   returns success and appends one line, its name and its numeric arguments, to the file named by
   STANDIN_LOG, or to standard output when that is unset. Nothing here shuts anything down. */
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>

static void log_call(const char *format, ...)
{
    const char *path = getenv("STANDIN_LOG");
    FILE *out = path ? fopen(path, "a") : stdout;
    va_list args;

    if (out == NULL)
        return;
    va_start(args, format);
    vfprintf(out, format, args);
    va_end(args);
    fputc('\n', out);
    if (out == stdout)
        fflush(out);
    else
        fclose(out);
}

int ExitWindowsEx(unsigned int flags, unsigned int reason)
{
    log_call("ExitWindowsEx %u %u", flags, reason);
    return 1;
}

int LockWorkStation(void)
{
    log_call("LockWorkStation");
    return 1;
}

unsigned char SetSuspendState(unsigned char hibernate, unsigned char force, unsigned char wake_events_disabled)
{
    log_call("SetSuspendState %u %u %u", hibernate, force, wake_events_disabled);
    return 1;
}

int OpenProcessToken(intptr_t process, unsigned int access, intptr_t *token)
{
    log_call("OpenProcessToken %ld %u", (long)process, access);
    *token = process;
    return 1;
}

int LookupPrivilegeValueW(const uint16_t *system_name, const uint16_t *name, int64_t *luid)
{
    log_call("LookupPrivilegeValueW");
    return 1;
}

struct token_privileges {
    uint32_t count;
    uint32_t luid_low;
    int32_t luid_high;
    uint32_t attributes;
};

int AdjustTokenPrivileges(intptr_t token, int disable_all, const struct token_privileges *state,
                          unsigned int length, void *previous, void *return_length)
{
    log_call("AdjustTokenPrivileges %ld %d %u %u %u", (long)token, disable_all, state->count,
             state->attributes, length);
    return 1;
}
