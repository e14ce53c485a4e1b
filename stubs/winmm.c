/* Stand-in for winmm, the Windows audio device API, built into libwinmm.so beside Speaker.exe:
 * Mono takes the code's Lib "winmm.dll" calls only from a native library. One output device
 * with a fixed name; each device's volume is kept for the life of the process. */
#include <string.h>

#define DEVICE_NAME "Stand-in wave output"

typedef struct {
    short wMid;
    short wPid;
    int vDriverVersion;
    char szPname[32];
    int dwFormats;
    short wChannels;
    short wReserved1;
    int dwSupport;
} WAVEOUTCAPS;

static unsigned int volumes[1] = {0xFFFFFFFFu};

int waveOutGetNumDevs(void) { return 1; }

int waveOutGetDevCaps(int id, WAVEOUTCAPS *caps, int size)
{
    if (id != 0 && id != -1) return 2; /* MMSYSERR_BADDEVICEID */
    if (caps == 0) return 11; /* MMSYSERR_INVALPARAM */
    memset(caps, 0, sizeof(WAVEOUTCAPS));
    strncpy(caps->szPname, DEVICE_NAME, sizeof(caps->szPname) - 1);
    caps->wChannels = 2;
    return 0;
}

int waveOutGetDevCapsA(int id, WAVEOUTCAPS *caps, int size) { return waveOutGetDevCaps(id, caps, size); }

int waveOutMessage(int device, int msg, int dw1, int dw2) { return 0; }

int waveOutGetVolume(int device, unsigned int *volume)
{
    if (device < 0 || device > 0 || volume == 0) return 2;
    *volume = volumes[device];
    return 0;
}

int waveOutSetVolume(int device, unsigned int volume)
{
    if (device < 0 || device > 0) return 2;
    volumes[device] = volume;
    return 0;
}
