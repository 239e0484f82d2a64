/* Stand-in for msvcr80.dll, the Visual C++ 2005 run-time, which Linux lacks:
 * operator new and operator delete, the calls that the codec runs (memset and
 * memcpy are libc's). The module keeps addresses in 32-bit fields, as in the
 * 32-bit process it was built for, so new hands out memory below 2 GB. */
#include <stddef.h>
#include <stdint.h>
#include <sys/mman.h>

#define LOW_BASE 0x10000000u
#define LOW_LIMIT 0x80000000u
#define HEADER 16

static uintptr_t next_hint = LOW_BASE;

/* ??2@YAPAXI@Z: void *operator new(unsigned int) */
void *operator_new(unsigned int size)
{
    size_t length = ((size_t)size + HEADER + 4095) & ~(size_t)4095;
    for (int round = 0; round < 2; round++, next_hint = LOW_BASE) {
        while (next_hint + length <= LOW_LIMIT) {
            char *block = mmap((void *)next_hint, length, PROT_READ | PROT_WRITE,
                               MAP_PRIVATE | MAP_ANONYMOUS, -1, 0);
            if (block == MAP_FAILED)
                return NULL;
            next_hint += length;
            if ((uintptr_t)block + length <= LOW_LIMIT) {
                *(size_t *)block = length;
                return block + HEADER;
            }
            munmap(block, length);
        }
    }
    return NULL;
}

/* ??3@YAXPAX@Z: void operator delete(void *) */
void operator_delete(void *pointer)
{
    if (pointer != NULL) {
        char *block = (char *)pointer - HEADER;
        munmap(block, *(size_t *)block);
    }
}
