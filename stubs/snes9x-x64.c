/* Stand-in for the SNES emulator that the program attaches to: it keeps 128 KiB of work RAM
 * at the host address of Form1's SNES_WRAM_BASE_ADDRESS and changes a few bytes as a running
 * game would. Offset 0x0010 counts up once a second; offsets 0x0012-0x0013 are rewritten with
 * 0x0000 once a second; the rest starts as a fixed pattern with a text at 0x0100.
 * Runs until it is stopped. */
#define _GNU_SOURCE
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <sys/mman.h>
#include <unistd.h>

#define WRAM_BASE 0x140B91C24UL
#define WRAM_SIZE 0x20000UL

int main(void)
{
    long page = sysconf(_SC_PAGESIZE);
    uintptr_t start = WRAM_BASE & ~(uintptr_t)(page - 1);
    size_t length = (WRAM_BASE + WRAM_SIZE - start + page - 1) & ~(size_t)(page - 1);
    void *mapped = mmap((void *)start, length, PROT_READ | PROT_WRITE,
                        MAP_PRIVATE | MAP_ANONYMOUS | MAP_FIXED_NOREPLACE, -1, 0);
    if (mapped != (void *)start) {
        perror("mmap");
        return 1;
    }
    volatile uint8_t *wram = (volatile uint8_t *)WRAM_BASE;
    for (size_t i = 0; i < WRAM_SIZE; i++)
        wram[i] = (uint8_t)(i * 7 >> 4);
    const char *text = "SNES WORK RAM";
    for (size_t i = 0; text[i]; i++)
        wram[0x100 + i] = (uint8_t)text[i];
    setvbuf(stdout, NULL, _IONBF, 0);
    printf("work RAM at %#lx\n", WRAM_BASE);
    for (;;) {
        wram[0x10]++;
        wram[0x12] = 0;
        wram[0x13] = 0;
        sleep(1);
    }
}
