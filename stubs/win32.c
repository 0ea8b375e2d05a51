/* Stand-in for the user32 and kernel32 calls of src/Misc.vb, built as libuser32.so and
   libkernel32.so. A window is a file, named by its title, in the folder STUB_WINDOWS names;
   messages sent to it are appended to it as lines. */
#define _GNU_SOURCE
#include <errno.h>
#include <spawn.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

typedef struct { intptr_t hProcess, hThread; int dwProcessId, dwThreadId; } PROCESS_INFORMATION;

/* A window's handle is its index here plus one. */
static char **windows;
static int window_count;

int FindWindowA(void *, const char *title)
{
    const char *folder = getenv("STUB_WINDOWS");
    char *path;
    if (!folder || asprintf(&path, "%s/%s", folder, title) < 0)
        return 0;
    int handle = 0;
    while (handle < window_count && strcmp(windows[handle], path))
        handle++;
    if (access(path, F_OK))
        handle = -1;
    else if (handle == window_count) {
        windows = realloc(windows, ++window_count * sizeof *windows);
        windows[handle] = strdup(path);
    }
    free(path);
    return handle + 1;
}

intptr_t SendMessageA(intptr_t hwnd, int msg, intptr_t wparam, intptr_t lparam)
{
    FILE *window = hwnd > 0 && hwnd <= window_count ? fopen(windows[hwnd - 1], "a") : NULL;
    if (!window)
        return 0;
    if (msg == 74) {
        struct { intptr_t dwData; int cbData; unsigned char *lpData; } *data = (void *)lparam;
        fprintf(window, "74 %ld %d ", (long)data->dwData, data->cbData);
        for (int i = 0; i < data->cbData; i++)
            fprintf(window, "%02X", data->lpData[i]);
    } else {
        fprintf(window, "%d %ld %ld", msg, (long)wparam, (long)lparam);
    }
    fputc('\n', window);
    return !fclose(window);
}

/* A hash of the name, so that every process gives a name the same number. */
unsigned RegisterWindowMessageA(const char *name)
{
    unsigned hash = 0;
    for (; *name; name++)
        hash = hash * 31 + (unsigned char)*name;
    return 0xC000 + hash % 0x4000;
}

unsigned GetTickCount(void)
{
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    return now.tv_sec * 1000 + now.tv_nsec / 1000000;
}

/* Errors are left in errno, which Mono keeps: a program that is not found gives 2, as on Windows. */
int CreateProcess(const char *application, const char *command_line, void *, void *, int, unsigned,
                  void *, const char *current_directory, void *, PROCESS_INFORMATION *process_information)
{
    char *line = strdup(command_line ? command_line : ""), *in = line, *out = line;
    char *argv[strlen(line) / 2 + 2];
    int argc = 0, quoted = 0;
    /* Words are split at spaces outside quotes; the quotes are dropped. */
    for (; *in; in++)
        if (*in == '"')
            quoted = !quoted;
        else if (*in != ' ' || quoted)
            *out++ = *in;
        else if (out > line && out[-1])
            *out++ = 0;
    *out = 0;
    for (char *word = line; word < out; word += strlen(word) + 1)
        argv[argc++] = word;
    argv[argc] = NULL;
    pid_t pid;
    posix_spawn_file_actions_t actions;
    posix_spawn_file_actions_init(&actions);
    if (current_directory)
        posix_spawn_file_actions_addchdir_np(&actions, current_directory);
    errno = posix_spawnp(&pid, application ? application : argv[0] ? argv[0] : "", &actions, NULL, argv, environ);
    posix_spawn_file_actions_destroy(&actions);
    free(line);
    if (errno)
        return 0;
    process_information->hProcess = process_information->dwProcessId = pid;
    return 1;
}
