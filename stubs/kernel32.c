/* Stand-in for the wake-timer functions of Windows' kernel32 (CreateWaitableTimerW, SetWaitableTimer,
   CancelWaitableTimer, CloseHandle), built off Windows as libkernel32.so beside the service's assemblies.
   This machine is not woken by it: each armed due time, as a local time, and each cancel is written as
   a line to the log named by KERNEL32_STUB_LOG (default /tmp/kernel32-waketimers.log). */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <time.h>

static intptr_t last_handle = 0;

static void local_time(time_t when, char *text, size_t size) {
    strftime(text, size, "%Y-%m-%d %H:%M:%S", localtime(&when));
}

static void log_line(const char *action, void *timer, const char *due) {
    const char *path = getenv("KERNEL32_STUB_LOG");
    FILE *log = fopen(path ? path : "/tmp/kernel32-waketimers.log", "a");
    char now[32];
    if (!log) return;
    local_time(time(NULL), now, sizeof now);
    fprintf(log, "%s %s timer %ld%s%s\n", now, action, (long)(intptr_t)timer, due ? " for " : "", due ? due : "");
    fclose(log);
}

void *CreateWaitableTimerW(void *attributes, int manual_reset, const void *name) {
    return (void *)__sync_add_and_fetch(&last_handle, 1);
}

/* A due time of 0 or more is absolute, in 100 ns units since 1601-01-01 UTC; a negative one is relative. */
int SetWaitableTimer(void *timer, const int64_t *due_time, int period, void *routine, void *argument, int resume) {
    time_t due = *due_time >= 0 ? (time_t)(*due_time / 10000000 - 11644473600LL) : time(NULL) - (time_t)(*due_time / 10000000);
    char text[32];
    local_time(due, text, sizeof text);
    log_line(resume ? "armed (resume)" : "armed", timer, text);
    return 1;
}

int CancelWaitableTimer(void *timer) {
    log_line("cancelled", timer, NULL);
    return 1;
}

int CloseHandle(void *handle) {
    return 1;
}
