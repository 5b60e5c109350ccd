/*
 * Stand-in for kernel32's named file mapping that 002_BelmeTix's FSetup opens to hand the setup to
 * a calibration tool (CreateFileMappingA, MapViewOfFile, UnmapViewOfFile, CloseHandle,
 * GetLastError, RtlMoveMemory). Mapped entry by entry (names with an fm_ prefix) in
 * BelmeTix.exe.config. A mapping backed by the paging file is POSIX shared memory of its name
 * (shm_open), so another process that opens the name shares the same bytes.
 */
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <sys/mman.h>
#include <unistd.h>

#define FM_MAX 16

static struct { int fd; size_t size; char name[256]; } fm_maps[FM_MAX];
static struct { void *addr; size_t size; } fm_views[FM_MAX];
static int32_t fm_error;

int32_t fm_CreateFileMappingA(int32_t file, void *attributes, int32_t protect, int32_t size_high, int32_t size_low, const char *name)
{
    for (int i = 0; i < FM_MAX; i++) {
        if (fm_maps[i].size == 0) {
            snprintf(fm_maps[i].name, sizeof fm_maps[i].name, "/%s", name ? name : "fm");
            int fd = shm_open(fm_maps[i].name, O_CREAT | O_RDWR, 0600);
            if (fd < 0 || ftruncate(fd, (off_t)(uint32_t)size_low) != 0) {
                fm_error = errno;
                if (fd >= 0) close(fd);
                return 0;
            }
            fm_maps[i].fd = fd;
            fm_maps[i].size = (uint32_t)size_low;
            return i + 1;
        }
    }
    fm_error = EMFILE;
    return 0;
}

void *fm_MapViewOfFile(int32_t mapping, int32_t access, int32_t offset_high, int32_t offset_low, int32_t bytes)
{
    if (mapping < 1 || mapping > FM_MAX || fm_maps[mapping - 1].size == 0) { fm_error = EBADF; return 0; }
    size_t size = bytes > 0 ? (size_t)bytes : fm_maps[mapping - 1].size;
    void *addr = mmap(0, size, PROT_READ | PROT_WRITE, MAP_SHARED, fm_maps[mapping - 1].fd, offset_low);
    if (addr == MAP_FAILED) { fm_error = errno; return 0; }
    for (int i = 0; i < FM_MAX; i++) {
        if (fm_views[i].addr == 0) { fm_views[i].addr = addr; fm_views[i].size = size; break; }
    }
    return addr;
}

int32_t fm_UnmapViewOfFile(void *addr)
{
    for (int i = 0; i < FM_MAX; i++) {
        if (fm_views[i].addr == addr && addr != 0) {
            munmap(addr, fm_views[i].size);
            fm_views[i].addr = 0;
            return 1;
        }
    }
    fm_error = EINVAL;
    return 0;
}

int32_t fm_CloseHandle(int32_t handle)
{
    if (handle < 1 || handle > FM_MAX || fm_maps[handle - 1].size == 0) { fm_error = EBADF; return 0; }
    close(fm_maps[handle - 1].fd);
    shm_unlink(fm_maps[handle - 1].name);
    fm_maps[handle - 1].size = 0;
    return 1;
}

int32_t fm_GetLastError(void) { return fm_error; }

void fm_RtlMoveMemory(void *destination, const void *source, int32_t length)
{
    if (length > 0) memmove(destination, source, (size_t)length);
}
