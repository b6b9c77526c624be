/*
 * Part of the STAND-INS in stubs/hunt, included by both .c files on Windows only: popen and pclose for
 * a program without a console. IxtaFen is a WinExe, and Microsoft's _popen hangs there, so the child
 * (ffmpeg or ffprobe) is started with CreateProcess, without a window, and an anonymous pipe to its
 * standard output ("r") or standard input ("w"). CreateProcess looks for the program in IxtaFen.exe's
 * folder first, then in the current and system folders, then on PATH; the child runs in IxtaFen.exe's
 * folder. On Linux the files use popen and pclose themselves.
 */
#include <io.h>
#include <fcntl.h>

/* The process behind each open pipe, for pclose. */
static struct child { FILE *f; HANDLE proc; struct child *next; } *children;
/* Held while a child end is inheritable, so that no other child started here inherits it. */
static SRWLOCK childLock = SRWLOCK_INIT;

static FILE *pipe_open(const char *command, const char *mode)
{
    int rd = mode[0] == 'r', fd;
    SECURITY_ATTRIBUTES sa = { sizeof sa, NULL, TRUE };
    STARTUPINFOA si = { sizeof si };
    PROCESS_INFORMATION pi;
    HANDLE r, w, mine, theirs;
    char line[8192], dir[MAX_PATH], *s;
    DWORD k = GetModuleFileNameA(NULL, dir, MAX_PATH);
    struct child *c = malloc(sizeof *c);
    FILE *f = NULL;
    if (!c) return NULL;
    s = strrchr(dir, '\\');
    if (k && s) *s = 0; else strcpy(dir, ".");
    snprintf(line, sizeof line, "%s", command); /* CreateProcessA may write into its command line */
    AcquireSRWLockExclusive(&childLock);
    if (CreatePipe(&r, &w, &sa, 0)) {
        mine = rd ? r : w;
        theirs = rd ? w : r;
        /* only the child's end is inherited */
        SetHandleInformation(mine, HANDLE_FLAG_INHERIT, 0);
        fd = _open_osfhandle((intptr_t)mine, rd ? _O_RDONLY : _O_WRONLY);
        f = fd < 0 ? NULL : _fdopen(fd, rd ? "rb" : "wb");
        if (!f) { if (fd >= 0) _close(fd); else CloseHandle(mine); }
        si.dwFlags = STARTF_USESTDHANDLES;
        si.hStdInput = rd ? GetStdHandle(STD_INPUT_HANDLE) : theirs;
        si.hStdOutput = rd ? theirs : GetStdHandle(STD_OUTPUT_HANDLE);
        si.hStdError = GetStdHandle(STD_ERROR_HANDLE);
        if (f && !CreateProcessA(NULL, line, NULL, NULL, TRUE, CREATE_NO_WINDOW, NULL, dir, &si, &pi)) {
            fclose(f);
            f = NULL;
        }
        /* the parent's copy of the child's end: closed, so the pipe ends when the child's does */
        CloseHandle(theirs);
    }
    if (f) {
        CloseHandle(pi.hThread);
        c->f = f;
        c->proc = pi.hProcess;
        c->next = children;
        children = c;
    }
    ReleaseSRWLockExclusive(&childLock);
    if (!f) free(c);
    return f;
}

/* Closes the pipe, waits for the child and returns its exit code (-1 for a FILE not from pipe_open). */
static int pipe_close(FILE *f)
{
    struct child **p, *c;
    DWORD code = (DWORD)-1;
    AcquireSRWLockExclusive(&childLock);
    for (p = &children; *p && (*p)->f != f; p = &(*p)->next)
        ;
    c = *p;
    if (c) *p = c->next;
    ReleaseSRWLockExclusive(&childLock);
    fclose(f);
    if (!c) return -1;
    WaitForSingleObject(c->proc, INFINITE);
    GetExitCodeProcess(c->proc, &code);
    CloseHandle(c->proc);
    free(c);
    return (int)code;
}

#undef popen
#undef pclose
#define popen pipe_open
#define pclose pipe_close
