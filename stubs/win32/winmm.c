/* Stand-in for Windows' winmm.dll, built as winmm.dll.so: a sound device with no sound card.
   It accepts the waveOut calls that NAudio's WaveOutEvent makes and finishes each buffer
   written at once: the header comes back done and never keeps the in-queue flag, so the
   player refills it at each wait and plays a file through to its end at about its own pace. */
#include <stdint.h>

typedef struct {
    void *lpData;
    uint32_t dwBufferLength, dwBytesRecorded;
    uintptr_t dwUser;
    uint32_t dwFlags, dwLoops;
    void *lpNext;
    uintptr_t reserved;
} WAVEHDR;

enum { WHDR_DONE = 1, WHDR_PREPARED = 2, WHDR_INQUEUE = 16 };

int waveOutOpen(void **phwo, uintptr_t device, void *format, uintptr_t callback, uintptr_t instance, uint32_t flags)
{
    *phwo = (void *)1;
    return 0;
}

int waveOutPrepareHeader(void *hwo, WAVEHDR *header, uint32_t size)
{
    header->dwFlags |= WHDR_PREPARED;
    return 0;
}

int waveOutWrite(void *hwo, WAVEHDR *header, uint32_t size)
{
    header->dwFlags = (header->dwFlags & ~WHDR_INQUEUE) | WHDR_DONE;
    return 0;
}

int waveOutUnprepareHeader(void *hwo, WAVEHDR *header, uint32_t size)
{
    header->dwFlags &= ~WHDR_PREPARED;
    return 0;
}

int waveOutReset(void *hwo) { return 0; }
int waveOutRestart(void *hwo) { return 0; }
int waveOutPause(void *hwo) { return 0; }
int waveOutClose(void *hwo) { return 0; }
