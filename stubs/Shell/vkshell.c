/* Stand-in for the Windows DLLs that the program calls (user32 RegisterHotKey/UnregisterHotKey,
   shell32 ShellExecute), mapped in by Mono's dllmap in FlexVoicekeyer.exe.config.
   A hot key is booked as a file named after the key combination in $TMPDIR/vkshell-hotkeys (or
   /tmp/vkshell-hotkeys), holding the owner's pid, window and id, so a combination that another
   window or program holds is refused as on Windows. ShellExecute hands the file or URL to the
   opener command in $VKSHELL_OPENER (default xdg-open), such as "mono .../explorer.exe". */
#include <errno.h>
#include <fcntl.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <unistd.h>

#define ERROR_HOTKEY_ALREADY_REGISTERED 1409
#define ERROR_HOTKEY_NOT_REGISTERED 1419
#define ERROR_NOT_ENOUGH_MEMORY 8

static struct { void *hwnd; int id; char path[600]; } booked[64];

/* The file of a combination; one left by a process that has ended is removed first. */
static void combination_file(char *path, size_t size, unsigned modifiers, unsigned key) {
    char dir[512], owner[128] = "";
    const char *tmp = getenv("TMPDIR");
    snprintf(dir, sizeof dir, "%s/vkshell-hotkeys", tmp && *tmp ? tmp : "/tmp");
    mkdir(dir, 0777);
    snprintf(path, size, "%s/%x-%x", dir, modifiers & 0xF, key);
    FILE *f = fopen(path, "r");
    if (f) {
        int pid = 0;
        if (fgets(owner, sizeof owner, f)) sscanf(owner, "%d", &pid);
        fclose(f);
        if (pid > 0 && kill(pid, 0) != 0 && errno == ESRCH) unlink(path);
    }
}

int RegisterHotKey(void *hwnd, int id, unsigned modifiers, unsigned key) {
    int slot = 0;
    while (slot < 64 && booked[slot].hwnd) slot++;
    if (slot == 64) { errno = ERROR_NOT_ENOUGH_MEMORY; return 0; }
    combination_file(booked[slot].path, sizeof booked[slot].path, modifiers, key);
    int fd = open(booked[slot].path, O_WRONLY | O_CREAT | O_EXCL, 0644);
    if (fd < 0) { errno = ERROR_HOTKEY_ALREADY_REGISTERED; return 0; }
    dprintf(fd, "%d %p %d\n", (int)getpid(), hwnd, id);
    close(fd);
    booked[slot].hwnd = hwnd;
    booked[slot].id = id;
    return 1;
}

int UnregisterHotKey(void *hwnd, int id) {
    for (int slot = 0; slot < 64; slot++)
        if (booked[slot].hwnd == hwnd && booked[slot].id == id) {
            unlink(booked[slot].path);
            booked[slot].hwnd = NULL;
            return 1;
        }
    errno = ERROR_HOTKEY_NOT_REGISTERED;
    return 0;
}

int ShellExecute(void *hwnd, const char *operation, const char *file, const char *parameters,
                 const char *directory, int show) {
    const char *opener = getenv("VKSHELL_OPENER");
    if (!opener || !*opener) opener = "xdg-open";
    pid_t pid = fork();
    if (pid == 0) {
        /* The opener runs in a grandchild, so no child is left to be waited for. */
        if (fork() == 0) execl("/bin/sh", "sh", "-c", "exec $0 \"$1\"", opener, file, (char *)NULL);
        _exit(0);
    }
    if (pid > 0) waitpid(pid, NULL, 0);
    return pid > 0 ? 42 : 2; /* above 32 means success */
}
