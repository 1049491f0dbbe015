/*
 * Stand-in for the kernel32 entries that iClassLibrary declares and that Mono's
 * /etc/mono/config does not map (OpenProcess, WaitForSingleObject, CloseHandle), for running
 * and testing this project on Linux under Mono. Mono loads it as libkernel32.so
 * through LD_LIBRARY_PATH.
 *   gcc -shared -fPIC -o stubs/native/bin/libkernel32.so stubs/native/kernel32.c
 * A process "handle" here is simply the process id.
 */
#include <stdio.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

#define WAIT_OBJECT_0 0x00000000
#define WAIT_TIMEOUT  0x00000102
#define WAIT_FAILED   0xFFFFFFFF
#define INFINITE      0xFFFFFFFF

/* 1 while /proc/<pid> exists and is not a zombie. */
static int alive(int pid)
{
    char path[64], buf[512];
    FILE *f;
    char *p;
    int zombie = 0;

    if (pid <= 0) return 0;
    snprintf(path, sizeof path, "/proc/%d/stat", pid);
    f = fopen(path, "r");
    if (!f) return 0;
    if (fgets(buf, sizeof buf, f) && (p = strrchr(buf, ')')) && p[1] == ' ')
        zombie = (p[2] == 'Z' || p[2] == 'X');
    fclose(f);
    return !zombie;
}

/* OpenProcess(access, inherit, pid): the pid when that process exists, else 0 (NULL). */
int OpenProcess(int dwDesiredAccess, int bInheritHandle, int dwProcessId)
{
    (void)dwDesiredAccess; (void)bInheritHandle;
    return alive(dwProcessId) ? dwProcessId : 0;
}

/* WaitForSingleObject(handle, ms) on a process handle: waits until it ends. */
unsigned int WaitForSingleObject(int hHandle, unsigned int dwMilliseconds)
{
    struct timespec t0, t;
    if (hHandle <= 0) return WAIT_FAILED;
    clock_gettime(CLOCK_MONOTONIC, &t0);
    while (alive(hHandle)) {
        if (dwMilliseconds != INFINITE) {
            clock_gettime(CLOCK_MONOTONIC, &t);
            if ((t.tv_sec - t0.tv_sec) * 1000 + (t.tv_nsec - t0.tv_nsec) / 1000000 >= (long)dwMilliseconds)
                return WAIT_TIMEOUT;
        }
        usleep(10000);
    }
    return WAIT_OBJECT_0;
}

/* CloseHandle(handle): a pid needs no closing. */
int CloseHandle(int hObject)
{
    return hObject > 0;
}
