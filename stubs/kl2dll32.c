/* Stand-in for the KeyLok II key and its Windows driver KL2DLL32.DLL, which can't be had here:
   the driver's KFUNC call, answering as an attached key would, built as a shared library that
   App.config maps KL2DLL32.DLL to under Mono.
   The key's serial and its 56 memory words live in the plain-text file named by the environment
   variable KEYLOK_DEVICE: the serial on the first line, then the words from address 0 on, one
   decimal number a line (missing lines read as 0). With the variable unset or the file missing,
   no key is attached and every call answers 0. */
#include <stdio.h>
#include <stdlib.h>
#include <time.h>

#define WORDS 56
#define REPLY(low, high) ((int)((unsigned)(low) | ((unsigned)(high) << 16)))

static unsigned challenge1, challenge2;
static int seeded, answer_due, can_read, can_write;

static unsigned rotate_left(unsigned word, unsigned count)
{
    return ((word << count) | (word >> (16 - count))) & 0xFFFF;
}

static int load(long *serial, unsigned words[WORDS])
{
    const char *path = getenv("KEYLOK_DEVICE");
    FILE *f = path ? fopen(path, "r") : NULL;
    int i;
    if (!f)
        return 0;
    if (fscanf(f, "%ld", serial) != 1)
        *serial = 0;
    for (i = 0; i < WORDS; i++)
        if (fscanf(f, "%u", &words[i]) != 1)
            words[i] = 0;
    fclose(f);
    return 1;
}

static void save(long serial, const unsigned words[WORDS])
{
    FILE *f = fopen(getenv("KEYLOK_DEVICE"), "w");
    int i;
    if (!f)
        return;
    fprintf(f, "%ld\n", serial);
    for (i = 0; i < WORDS; i++)
        fprintf(f, "%u\n", words[i]);
    fclose(f);
}

int KFUNC(int task, int arg2, int arg3, int arg4)
{
    long serial;
    unsigned words[WORDS];
    if (!load(&serial, words))
        return 0;
    if (answer_due) {
        /* The call after task 1 answers its challenge; a right answer gets the client ID codes. */
        answer_due = 0;
        if ((unsigned)task == (rotate_left(challenge1, challenge2 & 7) ^ 31568 ^ challenge2)
            && (unsigned)arg2 == rotate_left(challenge2, challenge1 & 15)
            && (unsigned)arg3 == (challenge1 ^ challenge2))
            return REPLY(36790, 50379);
        return 0;
    }
    switch (task) {
    case 1:
        if (arg2 != 33297 || arg3 != 51893 || arg4 != 18263)
            return 0;
        if (!seeded++)
            srand((unsigned)time(NULL));
        challenge1 = rand() & 0xFFFF;
        challenge2 = rand() & 0xFFFF;
        answer_due = 1;
        return REPLY(challenge1, challenge2);
    case 2:
        can_read = arg2 == 36280 && arg3 == 37842 && arg4 == 31568;
        return 0;
    case 3:
        return can_read ? (int)serial : 0;
    case 4:
        return can_read && arg2 >= 0 && arg2 < WORDS ? (int)words[arg2] : 0;
    case 5:
        can_write = can_read && arg2 == 26516 && arg3 == 42563 && arg4 == 52611;
        return 0;
    case 6:
        if (can_write && arg2 >= 0 && arg2 < WORDS) {
            words[arg2] = (unsigned)arg3 & 0xFFFF;
            save(serial, words);
        }
        return 0;
    case 65535:
        can_read = can_write = 0;
        return 0;
    }
    return 0;
}
