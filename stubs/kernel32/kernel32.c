/*
 * Stand-in for the Windows console and clock calls of kernel32.dll, which Mono can't load here.
 * It has only the functions that the programs declare, and does their work over the terminal:
 * colours become ANSI escapes, sizes come from the terminal, the title goes to the terminal,
 * Ctrl+C (SIGINT) and Ctrl+\ (SIGQUIT, the terminal's break key) reach the control handlers,
 * and SetLocalTime checks the date and time but never changes this machine's clock.
 * The programs' App.config maps kernel32.dll to this library with a dllmap.
 */
#include <errno.h>
#include <poll.h>
#include <pthread.h>
#include <signal.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/ioctl.h>
#include <unistd.h>

typedef struct { short x, y; } COORDS;
typedef struct { short left, top, right, bottom; } SMALL_RECT;
/* The layout that the program's CONSOLE_SCREEN_BUFFER_INFO declares. */
typedef struct {
    COORDS size;
    int cursor;
    short attributes;
    SMALL_RECT window;
    int maximum_window_size;
} BUFFER_INFO;
typedef struct {
    short year, month, day_of_week, day, hour, minute, second, milliseconds;
} SYSTEMTIME;
typedef int (*CONTROL_HANDLER)(int key);

enum { CTRL_C = 0, CTRL_BREAK = 1, MAX_HANDLERS = 16, MAX_TITLE = 1024 };

static short attributes = 0x07; /* the console's default, Gray on Black */
static char title[MAX_TITLE];

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static CONTROL_HANDLER handlers[MAX_HANDLERS];
static int handler_count;
static int event_pipe[2] = {-1, -1};
static struct sigaction old_int, old_quit;

/* A handle is the standard handle number itself: -10 input, -11 output, -12 error. */
void *GetStdHandle(int std_handle) { return (void *)(intptr_t)std_handle; }

static int fd_of(void *handle) { return -10 - (int)(intptr_t)handle; }

static void put(int fd, const char *text, size_t length) {
    while (length > 0) {
        ssize_t n = write(fd, text, length);
        if (n < 0 && errno == EINTR) continue;
        if (n <= 0) return;
        text += n;
        length -= n;
    }
}

/* Console colour bits are 1 blue, 2 green, 4 red, 8 bright; ANSI's are 1 red, 2 green, 4 blue. */
static int ansi(int nibble, int base, int bright_base) {
    int rgb = ((nibble & 1) << 2) | (nibble & 2) | ((nibble & 4) >> 2);
    return ((nibble & 8) ? bright_base : base) + rgb;
}

int SetConsoleTextAttribute(void *handle, short value) {
    char escape[32];
    int fd = fd_of(handle);
    attributes = value;
    if (isatty(fd)) {
        int n = snprintf(escape, sizeof escape, "\033[%d;%dm", ansi(value & 0xF, 30, 90),
                         ansi((value >> 4) & 0xF, 40, 100));
        put(fd, escape, n);
    }
    return 1;
}

int GetConsoleScreenBufferInfo(void *handle, BUFFER_INFO *info) {
    struct winsize size;
    short columns = 80, rows = 25;
    if (ioctl(fd_of(handle), TIOCGWINSZ, &size) == 0 && size.ws_col > 0 && size.ws_row > 0) {
        columns = size.ws_col;
        rows = size.ws_row;
    }
    memset(info, 0, sizeof *info);
    info->size.x = columns;
    info->size.y = rows;
    info->attributes = attributes;
    info->window.right = columns - 1;
    info->window.bottom = rows - 1;
    info->maximum_window_size = (rows << 16) | (unsigned short)columns;
    return 1;
}

/*
 * Mono hands a Visual Basic Declare's ByVal String over as UTF-8 (VBByRefStr), even to a W
 * function, so the title is kept in UTF-8 and sent to the terminal as the escape that sets a
 * window's title.
 */
int SetConsoleTitleW(const char *value) {
    snprintf(title, sizeof title, "%s", value);
    if (isatty(STDOUT_FILENO)) {
        put(STDOUT_FILENO, "\033]0;", 4);
        put(STDOUT_FILENO, title, strlen(title));
        put(STDOUT_FILENO, "\007", 1);
    }
    return 1;
}

/* The StringBuilder's buffer is UTF-16: the title is decoded into it. */
unsigned int GetConsoleTitleW(uint16_t *buffer, int size) {
    const unsigned char *next = (const unsigned char *)title;
    int n = 0;
    if (size <= 0) return 0;
    while (*next && n < size - 1) {
        uint32_t c = *next++;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        if (more) c &= 0x3F >> more;
        while (more-- > 0 && (*next & 0xC0) == 0x80) c = (c << 6) | (*next++ & 0x3F);
        if (c >= 0x10000) {
            if (n + 2 > size - 1) break;
            buffer[n++] = (uint16_t)(0xD800 + ((c - 0x10000) >> 10));
            buffer[n++] = (uint16_t)(0xDC00 + ((c - 0x10000) & 0x3FF));
        } else {
            buffer[n++] = (uint16_t)c;
        }
    }
    buffer[n] = 0;
    return n;
}

static void on_signal(int signal_number) {
    char key = signal_number == SIGINT ? CTRL_C : CTRL_BREAK;
    int saved = errno;
    if (write(event_pipe[1], &key, 1) < 0) {}
    errno = saved;
}

static void catch_signal(int signal_number, struct sigaction *old) {
    struct sigaction action;
    memset(&action, 0, sizeof action);
    action.sa_handler = on_signal;
    action.sa_flags = SA_RESTART;
    sigaction(signal_number, &action, old);
}

/* Mono's console driver takes SIGINT over when it first reads a terminal; take it back. */
static void keep_signal(int signal_number) {
    struct sigaction current;
    sigaction(signal_number, NULL, &current);
    if (current.sa_handler != on_signal) catch_signal(signal_number, NULL);
}

/*
 * Each event is handled on a thread of its own, as the system does, which ends with it, so that
 * Mono does not wait for it when the program ends: the handlers are called, the latest first,
 * until one returns nonzero; when none does, the default action ends the process through exit,
 * so that Mono still puts the terminal back as it found it.
 */
static void *handle_event(void *event) {
    int key = (int)(intptr_t)event, handled = 0;
    CONTROL_HANDLER called[MAX_HANDLERS];
    pthread_mutex_lock(&lock);
    int count = handler_count;
    memcpy(called, handlers, sizeof called);
    pthread_mutex_unlock(&lock);
    for (int i = count - 1; i >= 0 && !handled; i--) handled = called[i](key);
    if (!handled) exit(128 + (key == CTRL_C ? SIGINT : SIGQUIT));
    return NULL;
}

static void *dispatch_events(void *unused) {
    struct pollfd events = {event_pipe[0], POLLIN, 0};
    char key;
    pthread_t thread;
    (void)unused;
    for (;;) {
        int ready = poll(&events, 1, 200);
        pthread_mutex_lock(&lock);
        if (ready <= 0 || read(event_pipe[0], &key, 1) != 1) {
            if (handler_count > 0) keep_signal(SIGINT);
            pthread_mutex_unlock(&lock);
            continue;
        }
        pthread_mutex_unlock(&lock);
        if (pthread_create(&thread, NULL, handle_event, (void *)(intptr_t)key) == 0) pthread_detach(thread);
    }
    return NULL;
}

int SetConsoleCtrlHandler(CONTROL_HANDLER handler, int add) {
    int found = -1, result = 1;
    pthread_mutex_lock(&lock);
    if (event_pipe[0] < 0) {
        pthread_t thread;
        if (pipe(event_pipe) != 0 || pthread_create(&thread, NULL, dispatch_events, NULL) != 0) {
            pthread_mutex_unlock(&lock);
            return 0;
        }
        pthread_detach(thread);
    }
    for (int i = 0; i < handler_count; i++)
        if (handlers[i] == handler) found = i;
    if (add && handler_count < MAX_HANDLERS) {
        if (handler_count == 0) {
            catch_signal(SIGINT, &old_int);
            catch_signal(SIGQUIT, &old_quit);
        }
        handlers[handler_count++] = handler;
    } else if (!add && found >= 0) {
        memmove(&handlers[found], &handlers[found + 1], (handler_count - found - 1) * sizeof *handlers);
        if (--handler_count == 0) {
            sigaction(SIGINT, &old_int, NULL);
            sigaction(SIGQUIT, &old_quit, NULL);
        }
    } else {
        result = 0;
    }
    pthread_mutex_unlock(&lock);
    return result;
}

/* Answers as the system would, and leaves this machine's clock as it is. */
int SetLocalTime(const SYSTEMTIME *time) {
    static const int days[] = {31, 28, 31, 30, 31, 30, 31, 31, 30, 31, 30, 31};
    int leap, last_day;
    if (time->year < 1601 || time->year > 30827 || time->month < 1 || time->month > 12) return 0;
    leap = (time->year % 4 == 0 && time->year % 100 != 0) || time->year % 400 == 0;
    last_day = days[time->month - 1] + (time->month == 2 && leap);
    return time->day >= 1 && time->day <= last_day && time->hour >= 0 && time->hour < 24 &&
           time->minute >= 0 && time->minute < 60 && time->second >= 0 && time->second < 60 &&
           time->milliseconds >= 0 && time->milliseconds < 1000;
}
