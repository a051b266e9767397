/* STAND-IN for bass.dll, the BASS audio library, which has no build for this machine.
 * Only the functions the program calls. Decoding is real: a file is handed to Debian's ffprobe
 * (format and tags) and ffmpeg (samples, at the file's own rate and channel count, 32-bit float
 * with BASS_SAMPLE_FLOAT, else 16-bit), and a file they cannot read gives handle 0.
 * Playback stands in for a sound device: a playing stream's position advances with the clock at
 * the stream's own rate until its end, and no sound is made. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <time.h>
#include <unistd.h>
#include <sys/wait.h>

#define BASS_SAMPLE_FLOAT 0x100
#define BASS_STREAM_DECODE 0x200000
#define BASS_ATTRIB_VOL 2
#define BASS_CONFIG_GVOL_STREAM 5
#define BASS_ACTIVE_STOPPED 0
#define BASS_ACTIVE_PLAYING 1
#define BASS_ACTIVE_PAUSED 3
#define MAX_STREAMS 256
#define MAX_TAGS 32

typedef struct {
    uint32_t freq, chans, flags, ctype, origres, plugin, sample;
    const char *filename;
} BASS_CHANNELINFO;

typedef struct {
    int used;
    char *file;
    uint32_t freq, chans, flags;
    unsigned char *data;
    int64_t length, pos;     /* bytes; pos is the decode position or the position at play_start */
    int state;               /* playback streams: stopped, playing or paused */
    double play_start;
    float volume;
    char *tag_keys[MAX_TAGS], *tag_values[MAX_TAGS];
    int tag_count;
} Stream;

static Stream streams[MAX_STREAMS];
static int initialized;
static int gvol_stream = 10000;

static double now(void) {
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC, &ts);
    return ts.tv_sec + ts.tv_nsec / 1e9;
}

/* Runs a program and returns all it writes to standard output (NUL-terminated), or NULL. */
static unsigned char *run_capture(char *const argv[], int64_t *out_len) {
    int fd[2];
    if (pipe(fd) != 0) return NULL;
    pid_t pid = fork();
    if (pid < 0) { close(fd[0]); close(fd[1]); return NULL; }
    if (pid == 0) {
        dup2(fd[1], 1);
        close(fd[0]); close(fd[1]);
        execvp(argv[0], argv);
        _exit(127);
    }
    close(fd[1]);
    int64_t cap = 1 << 20, len = 0;
    unsigned char *buf = malloc(cap + 1);
    ssize_t n;
    while (buf && (n = read(fd[0], buf + len, cap - len)) > 0) {
        len += n;
        if (len == cap) { cap *= 2; buf = realloc(buf, cap + 1); }
    }
    close(fd[0]);
    int status;
    waitpid(pid, &status, 0);
    if (!buf || !WIFEXITED(status) || WEXITSTATUS(status) != 0) { free(buf); return NULL; }
    buf[len] = 0;
    *out_len = len;
    return buf;
}

/* Reads "key=value" lines of ffprobe's default output; TAG: lines become tags. A line without
 * "=" continues the value before it. */
static void parse_probe(Stream *s, char *text) {
    char *line, *save = NULL, *last_value = NULL;
    for (line = strtok_r(text, "\n", &save); line; line = strtok_r(NULL, "\n", &save)) {
        char *eq = strchr(line, '=');
        if (!eq) {
            if (last_value && s->tag_count > 0) {
                size_t l = strlen(last_value);
                char *joined = malloc(l + strlen(line) + 2);
                sprintf(joined, "%s\n%s", last_value, line);
                free(last_value);
                s->tag_values[s->tag_count - 1] = last_value = joined;
            }
            continue;
        }
        *eq = 0;
        last_value = NULL;
        if (strcmp(line, "sample_rate") == 0) s->freq = atoi(eq + 1);
        else if (strcmp(line, "channels") == 0) s->chans = atoi(eq + 1);
        else if (strncmp(line, "TAG:", 4) == 0 && s->tag_count < MAX_TAGS) {
            s->tag_keys[s->tag_count] = strdup(line + 4);
            s->tag_values[s->tag_count] = last_value = strdup(eq + 1);
            s->tag_count++;
        }
    }
}

static Stream *get(int handle) {
    if (handle < 1 || handle > MAX_STREAMS || !streams[handle - 1].used) return NULL;
    return &streams[handle - 1];
}

static int bytes_per_second(Stream *s) {
    return s->freq * s->chans * ((s->flags & BASS_SAMPLE_FLOAT) ? 4 : 2);
}

/* The playback position now; a playing stream that reaches its end stops there. */
static int64_t current_pos(Stream *s) {
    if (s->state != BASS_ACTIVE_PLAYING) return s->pos;
    int align = bytes_per_second(s) / s->freq;
    int64_t pos = s->pos + (int64_t)((now() - s->play_start) * s->freq) * align;
    if (pos >= s->length) { s->state = BASS_ACTIVE_STOPPED; s->pos = s->length; return s->length; }
    return pos;
}

/* Used by the tags.dll stand-in: the value of a tag of a stream, matched ignoring case, or NULL.
 * With no key it answers "" for a stream that exists. */
const char *bass_stub_tag(int handle, const char *key) {
    Stream *s = get(handle);
    if (!s) return NULL;
    if (!key) return "";
    for (int i = 0; i < s->tag_count; i++)
        if (strcasecmp(s->tag_keys[i], key) == 0) return s->tag_values[i];
    return NULL;
}

int BASS_Init(int device, uint32_t freq, uint32_t flags, int win, int clsid) {
    if (initialized) return 0;
    initialized = 1;
    return 1;
}

/* Frees what a stream holds and marks its slot free. */
static void clear_stream(Stream *s) {
    free(s->file);
    free(s->data);
    for (int i = 0; i < s->tag_count; i++) { free(s->tag_keys[i]); free(s->tag_values[i]); }
    memset(s, 0, sizeof *s);
}

int BASS_StreamFree(int handle) {
    Stream *s = get(handle);
    if (!s) return 0;
    clear_stream(s);
    return 1;
}

int BASS_Free(void) {
    if (!initialized) return 0;
    for (int h = 1; h <= MAX_STREAMS; h++) BASS_StreamFree(h);
    initialized = 0;
    return 1;
}

int BASS_SetConfig(uint32_t option, uint32_t value) {
    if (option != BASS_CONFIG_GVOL_STREAM || value > 10000) return 0;
    gvol_stream = value;
    return 1;
}

uint32_t BASS_GetConfig(uint32_t option) {
    return option == BASS_CONFIG_GVOL_STREAM ? (uint32_t)gvol_stream : (uint32_t)-1;
}

/* The file name may use Windows' backslashes, as the program builds some paths with them. */
uint32_t BASS_StreamCreateFile(int mem, const char *file_name, uint64_t offset, uint64_t length, uint32_t flags) {
    if (mem || !file_name || (!initialized && !(flags & BASS_STREAM_DECODE))) return 0;
    char file[4096];
    snprintf(file, sizeof file, "%s", file_name);
    for (char *c = file; *c; c++) if (*c == '\\') *c = '/';
    int slot = 0;
    while (slot < MAX_STREAMS && streams[slot].used) slot++;
    if (slot == MAX_STREAMS) return 0;

    char *probe_argv[] = {"ffprobe", "-v", "error", "-select_streams", "a:0", "-show_entries",
                          "stream=sample_rate,channels:stream_tags:format_tags", "-of", "default=nw=1",
                          file, NULL};
    int64_t len;
    char *probe = (char *)run_capture(probe_argv, &len);
    if (!probe) return 0;
    Stream *s = &streams[slot];
    memset(s, 0, sizeof *s);
    parse_probe(s, probe);
    free(probe);

    int is_float = (flags & BASS_SAMPLE_FLOAT) != 0;
    char *decode_argv[] = {"ffmpeg", "-v", "error", "-nostdin", "-i", file, "-map", "0:a:0",
                           "-f", is_float ? "f32le" : "s16le", "-c:a", is_float ? "pcm_f32le" : "pcm_s16le",
                           "pipe:1", NULL};
    s->data = s->freq && s->chans ? run_capture(decode_argv, &s->length) : NULL;
    if (!s->data || s->length == 0) {
        clear_stream(s);
        return 0;
    }
    s->used = 1;
    s->file = strdup(file);
    s->flags = flags;
    s->volume = 1;
    return slot + 1;
}

int BASS_ChannelGetInfo(int handle, BASS_CHANNELINFO *info) {
    Stream *s = get(handle);
    if (!s || !info) return 0;
    memset(info, 0, sizeof *info);
    info->freq = s->freq;
    info->chans = s->chans;
    info->flags = s->flags;
    info->ctype = 0x10000; /* a plain file stream */
    info->filename = s->file;
    return 1;
}

int64_t BASS_ChannelGetLength(int handle, uint32_t mode) {
    Stream *s = get(handle);
    return s && mode == 0 ? s->length : -1;
}

int64_t BASS_ChannelGetPosition(int handle, uint32_t mode) {
    Stream *s = get(handle);
    return s && mode == 0 ? current_pos(s) : -1;
}

int BASS_ChannelSetPosition(int handle, uint64_t pos, uint32_t mode) {
    Stream *s = get(handle);
    if (!s || mode != 0 || pos > (uint64_t)s->length) return 0;
    int align = bytes_per_second(s) / s->freq;
    s->pos = pos - pos % align;
    s->play_start = now();
    return 1;
}

double BASS_ChannelBytes2Seconds(int handle, uint64_t pos) {
    Stream *s = get(handle);
    return s ? (double)pos / bytes_per_second(s) : -1;
}

uint64_t BASS_ChannelSeconds2Bytes(int handle, double secs) {
    Stream *s = get(handle);
    if (!s) return (uint64_t)-1;
    return (uint64_t)(secs * s->freq) * (bytes_per_second(s) / s->freq);
}

/* Decoding streams only: copies the next bytes and moves on; -1 at the end. */
int BASS_ChannelGetData(int handle, void *buffer, uint32_t length) {
    Stream *s = get(handle);
    if (!s || !(s->flags & BASS_STREAM_DECODE) || s->pos >= s->length) return -1;
    int64_t n = length & 0x0FFFFFFF;
    if (n > s->length - s->pos) n = s->length - s->pos;
    memcpy(buffer, s->data + s->pos, n);
    s->pos += n;
    return (int)n;
}

int BASS_ChannelSetAttribute(int handle, uint32_t attrib, float value) {
    Stream *s = get(handle);
    if (!s || attrib != BASS_ATTRIB_VOL) return 0;
    s->volume = value;
    return 1;
}

int BASS_ChannelIsActive(int handle) {
    Stream *s = get(handle);
    if (!s) return BASS_ACTIVE_STOPPED;
    if (s->flags & BASS_STREAM_DECODE) return s->pos < s->length ? BASS_ACTIVE_PLAYING : BASS_ACTIVE_STOPPED;
    current_pos(s);
    return s->state;
}

int BASS_ChannelPlay(int handle, int restart) {
    Stream *s = get(handle);
    if (!s || (s->flags & BASS_STREAM_DECODE)) return 0;
    if (restart) s->pos = 0;
    else {
        s->pos = current_pos(s);
        if (s->state == BASS_ACTIVE_STOPPED && s->pos >= s->length) s->pos = 0;
    }
    s->state = BASS_ACTIVE_PLAYING;
    s->play_start = now();
    return 1;
}

int BASS_ChannelPause(int handle) {
    Stream *s = get(handle);
    if (!s || s->state != BASS_ACTIVE_PLAYING) return 0;
    s->pos = current_pos(s);
    if (s->state == BASS_ACTIVE_PLAYING) s->state = BASS_ACTIVE_PAUSED;
    return 1;
}
