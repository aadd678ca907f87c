/* The Mono start: stands in for the plain `mono` command.
 * EmfBox keeps every handle in a 32-bit Integer. This non-PIE program makes every malloc of
 * the process come from the brk heap just above it (one arena, no mmap'd chunks), so that
 * libgdiplus' handles and the Win32 stand-in's pointers stay under 2 GiB.
 * Usage: monohost Program.exe [args]  */
#include <malloc.h>
#include <sys/personality.h>
#include <unistd.h>
#include <mono/jit/jit.h>

int mono_main(int argc, char *argv[]);

int main(int argc, char *argv[])
{
    /* With address randomization the heap may start up to 1 GiB higher, where Mono's 32-bit
     * code mappings can stop it and send malloc to mmap, above 4 GiB: start again without it. */
    int p = personality(0xffffffff);
    if (p != -1 && !(p & ADDR_NO_RANDOMIZE) && personality(p | ADDR_NO_RANDOMIZE) != -1)
        execv("/proc/self/exe", argv);
    mallopt(M_ARENA_MAX, 1);
    mallopt(M_MMAP_MAX, 0);
    return mono_main(argc, argv);
}
