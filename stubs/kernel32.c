/* Stand-in for the four kernel32 calls that SnesMemory.vb declares (OpenProcess, CloseHandle,
 * ReadProcessMemory, WriteProcessMemory), for Linux under Mono. Loaded with LD_PRELOAD.
 * A process handle is the process id; reads and writes go through process_vm_readv and
 * process_vm_writev. */
#define _GNU_SOURCE
#include <signal.h>
#include <stddef.h>
#include <stdint.h>
#include <sys/types.h>
#include <sys/uio.h>

void *OpenProcess(uint32_t access, int inherit, int pid)
{
    (void)access;
    (void)inherit;
    if (pid <= 0 || kill(pid, 0) != 0)
        return NULL;
    return (void *)(intptr_t)pid;
}

int CloseHandle(void *handle)
{
    return handle != NULL;
}

static int transfer(void *handle, void *address, void *buffer, int size, size_t *done, int write)
{
    struct iovec local = { buffer, (size_t)size };
    struct iovec remote = { address, (size_t)size };
    pid_t pid = (pid_t)(intptr_t)handle;
    ssize_t n = write ? process_vm_writev(pid, &local, 1, &remote, 1, 0)
                      : process_vm_readv(pid, &local, 1, &remote, 1, 0);
    if (done)
        *done = n < 0 ? 0 : (size_t)n;
    return n == size;
}

int ReadProcessMemory(void *handle, void *address, void *buffer, int size, size_t *read)
{
    return transfer(handle, address, buffer, size, read, 0);
}

int WriteProcessMemory(void *handle, void *address, void *buffer, int size, size_t *written)
{
    return transfer(handle, address, buffer, size, written, 1);
}
