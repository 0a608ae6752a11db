/*
 * Stand-in for winmm.dll (Windows' MCI device layer), which can't be had outside Windows.
 * Built as libwinmm.so and laid beside the program, Mono loads it for "winmm.dll".
 * It exports mciSendStringA and answers the MCI command strings that csMusicLibrary sends.
 * It makes no sound: it reads each audio file through libsndfile for its length, sample rate
 * and format name, and keeps the position with the clock.
 */
#include <sndfile.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define MCIERR_UNRECOGNIZED_COMMAND 261
#define MCIERR_INVALID_DEVICE_NAME 263
#define MCIERR_FILE_NOT_FOUND 275
#define MCIERR_DUPLICATE_ALIAS 289

enum { STOPPED, PLAYING, PAUSED };
static const char *mode_names[] = { "stopped", "playing", "paused" };

static struct {
    int open;
    char alias[64];
    char format[128];
    double length_ms, position_ms, started;
    int rate, speed, mode;
    int left_volume, right_volume;
} dev;

static double now_ms(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec * 1000.0 + ts.tv_nsec / 1e6;
}

/* Brings the position up to the clock; playback stops at the end of the file. */
static void advance(void)
{
    double t = now_ms();
    if (dev.mode == PLAYING) {
        dev.position_ms += (t - dev.started) * dev.speed / dev.rate;
        if (dev.position_ms >= dev.length_ms) {
            dev.position_ms = dev.length_ms;
            dev.mode = STOPPED;
        }
    }
    dev.started = t;
}

static void set_mode(int mode, double position_ms)
{
    advance();
    if (position_ms >= 0)
        dev.position_ms = position_ms < dev.length_ms ? position_ms : dev.length_ms;
    dev.mode = (mode == PLAYING && dev.position_ms >= dev.length_ms) ? STOPPED : mode;
}

static int open_file(const char *path, const char *alias)
{
    SF_INFO info = { 0 };
    SF_FORMAT_INFO format = { 0 };
    SNDFILE *file;

    if (dev.open)
        return MCIERR_DUPLICATE_ALIAS;
    file = sf_open(path, SFM_READ, &info);
    if (!file || info.samplerate <= 0)
        return MCIERR_FILE_NOT_FOUND;
    format.format = info.format & SF_FORMAT_TYPEMASK;
    sf_command(file, SFC_GET_FORMAT_INFO, &format, sizeof format);
    sf_close(file);

    memset(&dev, 0, sizeof dev);
    dev.open = 1;
    snprintf(dev.alias, sizeof dev.alias, "%s", alias);
    snprintf(dev.format, sizeof dev.format, "%s", format.name ? format.name : "");
    dev.length_ms = info.frames * 1000.0 / info.samplerate;
    dev.rate = dev.speed = info.samplerate;
    dev.left_volume = dev.right_volume = 1000;
    dev.started = now_ms();
    return 0;
}

/* A channel's on or off is taken and, as nothing sounds, has no further effect. */
static int on_off(const char *word)
{
    return !strcmp(word, "on") || !strcmp(word, "off") ? 0 : MCIERR_UNRECOGNIZED_COMMAND;
}

static int clamp_volume(const char *word)
{
    int v = atoi(word);
    return v < 0 ? 0 : v > 1000 ? 1000 : v;
}

/* Runs one command on the open device; w holds its words after the verb and the alias. */
static int device_command(const char *verb, char **w, int n, char *reply, size_t size)
{
    advance();
    if (!strcmp(verb, "close") && n == 0)
        dev.open = 0;
    else if (!strcmp(verb, "play") && n == 0)
        set_mode(PLAYING, -1);
    else if (!strcmp(verb, "play") && n == 2 && !strcmp(w[0], "from"))
        set_mode(PLAYING, atof(w[1]));
    else if (!strcmp(verb, "seek") && n == 2 && !strcmp(w[0], "to"))
        set_mode(STOPPED, atof(w[1]));
    else if (!strcmp(verb, "pause") && n == 0)
        set_mode(dev.mode == PLAYING ? PAUSED : dev.mode, -1);
    else if (!strcmp(verb, "resume") && n == 0)
        set_mode(dev.mode == PAUSED ? PLAYING : dev.mode, -1);
    else if (!strcmp(verb, "stop") && n == 0)
        set_mode(STOPPED, -1);
    else if (!strcmp(verb, "status") && n == 1 && !strcmp(w[0], "length"))
        snprintf(reply, size, "%.0f", dev.length_ms);
    else if (!strcmp(verb, "status") && n == 1 && !strcmp(w[0], "position"))
        snprintf(reply, size, "%.0f", dev.position_ms);
    else if (!strcmp(verb, "status") && n == 1 && !strcmp(w[0], "mode"))
        snprintf(reply, size, "%s", mode_names[dev.mode]);
    else if (!strcmp(verb, "status") && n == 1 && !strcmp(w[0], "speed"))
        snprintf(reply, size, "%d", dev.speed);
    else if (!strcmp(verb, "status") && n == 1 && !strcmp(w[0], "volume"))
        snprintf(reply, size, "%d", (dev.left_volume + dev.right_volume) / 2);
    else if (!strcmp(verb, "status") && n == 2 && !strcmp(w[0], "left") && !strcmp(w[1], "volume"))
        snprintf(reply, size, "%d", dev.left_volume);
    else if (!strcmp(verb, "status") && n == 2 && !strcmp(w[0], "right") && !strcmp(w[1], "volume"))
        snprintf(reply, size, "%d", dev.right_volume);
    else if (!strcmp(verb, "sysinfo") && n == 1 && !strcmp(w[0], "installname"))
        snprintf(reply, size, "%s", dev.format);
    else if (!strcmp(verb, "set") && n == 3 && !strcmp(w[0], "time") && !strcmp(w[1], "format")
             && (!strcmp(w[2], "milliseconds") || !strcmp(w[2], "ms")))
        ;
    else if (!strcmp(verb, "set") && n == 2 && !strcmp(w[0], "speed") && atoi(w[1]) > 0)
        dev.speed = atoi(w[1]);
    else if (!strcmp(verb, "set") && n == 3 && !strcmp(w[0], "audio") && !strcmp(w[1], "all"))
        return on_off(w[2]);
    else if (!strcmp(verb, "setaudio") && n == 3 && !strcmp(w[0], "volume") && !strcmp(w[1], "to"))
        dev.left_volume = dev.right_volume = clamp_volume(w[2]);
    else if (!strcmp(verb, "setaudio") && n == 4 && !strcmp(w[0], "left") && !strcmp(w[1], "volume")
             && !strcmp(w[2], "to"))
        dev.left_volume = clamp_volume(w[3]);
    else if (!strcmp(verb, "setaudio") && n == 4 && !strcmp(w[0], "right") && !strcmp(w[1], "volume")
             && !strcmp(w[2], "to"))
        dev.right_volume = clamp_volume(w[3]);
    else if (!strcmp(verb, "setaudio") && n == 2 && (!strcmp(w[0], "left") || !strcmp(w[0], "right")))
        return on_off(w[1]);
    else
        return MCIERR_UNRECOGNIZED_COMMAND;
    return 0;
}

int mciSendStringA(const char *command, char *returnString, unsigned int returnLength, int hwndCallback)
{
    char line[1024], path[1024] = "", reply[256] = "", *w[16], *p;
    int n = 0, result;
    (void)hwndCallback;

    snprintf(line, sizeof line, "%s", command ? command : "");
    p = line;
    /* open takes a path, quoted when it holds spaces */
    if (!strncmp(p, "open ", 5)) {
        p += 5;
        while (*p == ' ')
            p++;
        if (*p == '"') {
            char *end = strchr(p + 1, '"');
            if (!end)
                return MCIERR_UNRECOGNIZED_COMMAND;
            *end = '\0';
            snprintf(path, sizeof path, "%s", p + 1);
            p = end + 1;
        } else {
            size_t len = strcspn(p, " ");
            snprintf(path, sizeof path, "%.*s", (int)len, p);
            p += len;
        }
    }
    for (p = strtok(p, " "); p && n < 16; p = strtok(NULL, " "))
        w[n++] = p;

    if (path[0])
        return n == 2 && !strcmp(w[0], "alias") ? open_file(path, w[1]) : MCIERR_UNRECOGNIZED_COMMAND;
    if (n == 2 && !strcmp(w[0], "close") && !strcmp(w[1], "all")) {
        dev.open = 0;
        return 0;
    }
    if (n < 2)
        return MCIERR_UNRECOGNIZED_COMMAND;
    if (!dev.open || strcmp(w[1], dev.alias))
        return MCIERR_INVALID_DEVICE_NAME;
    result = device_command(w[0], w + 2, n - 2, reply, sizeof reply);
    if (result == 0 && reply[0] && returnString && returnLength > 0)
        snprintf(returnString, returnLength, "%s", reply);
    return result;
}
