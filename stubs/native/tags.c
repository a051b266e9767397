/* STAND-IN for tags.dll (TAGS_Read, the tag reading add-on of BASS), which has no build for this
 * machine. It answers for the streams of the bass.dll stand-in, with the parts of the tag format
 * the program uses: %TITL, %ARTI, %ALBM, %GNRE, %YEAR, %CMNT, %TRCK, %COMP, %COPY and
 * %IFV2(x,a,b), which gives a when x is not empty, else b. Other text is copied as it is.
 * The answer lies in memory below 2 GiB, since the program reads its address as an Int32. */
#define _GNU_SOURCE
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/mman.h>

#ifdef MAP_32BIT
#define LOW_ADDRESS NULL
#else
#define MAP_32BIT 0
#define LOW_ADDRESS ((void *)0x40000000) /* only a hint: where MAP_32BIT is missing (Arm) */
#endif
#define ANSWER_SIZE (1 << 16)

const char *bass_stub_tag(int handle, const char *key);

static char *answer;

static const struct { const char *field; const char *keys[3]; } fields[] = {
    {"TITL", {"title"}}, {"ARTI", {"artist"}}, {"ALBM", {"album"}}, {"GNRE", {"genre"}},
    {"YEAR", {"date", "year"}}, {"CMNT", {"comment", "description"}}, {"TRCK", {"track", "tracknumber"}},
    {"COMP", {"composer"}}, {"COPY", {"copyright"}}};

static void append(char *out, size_t *len, const char *text, size_t n) {
    if (*len + n >= ANSWER_SIZE) n = ANSWER_SIZE - 1 - *len;
    memcpy(out + *len, text, n);
    *len += n;
    out[*len] = 0;
}

/* Finds the end of one %IFV2 argument: the comma or closing bracket at this depth. */
static const char *arg_end(const char *p) {
    int depth = 0;
    for (; *p; p++) {
        if (*p == '(') depth++;
        else if (*p == ')') { if (depth == 0) return p; depth--; }
        else if (*p == ',' && depth == 0) return p;
    }
    return p;
}

static void expand(int handle, const char *fmt, size_t fmt_len, char *out, size_t *len) {
    const char *p = fmt, *end = fmt + fmt_len;
    while (p < end) {
        if (*p == '%' && end - p >= 6 && strncmp(p, "%IFV2(", 6) == 0) {
            const char *x = p + 6, *x_end = arg_end(x);
            const char *a = x_end + 1, *a_end = *x_end == ',' ? arg_end(a) : x_end;
            const char *b = a_end + 1, *b_end = *a_end == ',' ? arg_end(b) : a_end;
            char *test = malloc(ANSWER_SIZE);
            size_t test_len = 0;
            test[0] = 0;
            expand(handle, x, x_end - x, test, &test_len);
            if (test_len > 0) expand(handle, a, a_end - a, out, len);
            else if (*a_end == ',') expand(handle, b, b_end - b, out, len);
            free(test);
            p = *b_end ? b_end + 1 : b_end;
            continue;
        }
        if (*p == '%' && end - p >= 5) {
            size_t f;
            for (f = 0; f < sizeof fields / sizeof fields[0]; f++)
                if (strncmp(p + 1, fields[f].field, 4) == 0) break;
            if (f < sizeof fields / sizeof fields[0]) {
                for (int k = 0; k < 3 && fields[f].keys[k]; k++) {
                    const char *value = bass_stub_tag(handle, fields[f].keys[k]);
                    if (value) { append(out, len, value, strlen(value)); break; }
                }
                p += 5;
                continue;
            }
        }
        append(out, len, p, 1);
        p++;
    }
}

/* Returns the expanded format, or NULL for an unknown handle. */
const char *TAGS_Read(int handle, const char *fmt) {
    if (!fmt) return NULL;
    if (!answer) {
        answer = mmap(LOW_ADDRESS, ANSWER_SIZE, PROT_READ | PROT_WRITE, MAP_PRIVATE | MAP_ANONYMOUS | MAP_32BIT, -1, 0);
        if (answer != MAP_FAILED && (uintptr_t)answer + ANSWER_SIZE > 0x80000000u) { munmap(answer, ANSWER_SIZE); answer = MAP_FAILED; }
        if (answer == MAP_FAILED) { answer = NULL; return NULL; }
    }
    if (!bass_stub_tag(handle, NULL)) return NULL;
    size_t len = 0;
    answer[0] = 0;
    expand(handle, fmt, strlen(fmt), answer, &len);
    return answer;
}
