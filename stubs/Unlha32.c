/* Stand-in for Unlha32.dll, the Windows LZH library that is not to be had on Linux.
 * Built as an ELF shared object named Unlha32.dll beside IefSaver.exe, so that fMain's Declare loads it.
 * Unlha(hWnd, szCmdLine, szOutput, dwSize) takes the two command lines that fMain builds:
 *   a [-switches] "ARCHIVE" "DIR\" *.*   packs every file under DIR with its relative path
 *   e [-switches] "ARCHIVE" "DIR\" *.*   unpacks all of ARCHIVE into DIR, paths kept
 * and hands the work to jlha (Debian's jlha-utils; its y option keeps Japanese names as Shift_JIS).
 * Returns 0 on success and non-zero on failure. */
#include <dirent.h>
#include <fcntl.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/wait.h>
#include <unistd.h>

/* The next word of the command line: quotes removed, backslashes made path separators */
static char *next_word(char **p)
{
    char *s = *p, *w, *d;
    int quoted = 0;
    while (*s == ' ') s++;
    if (!*s) return NULL;
    w = d = s;
    for (; *s && (quoted || *s != ' '); s++) {
        if (*s == '"') quoted = !quoted;
        else *d++ = (*s == '\\') ? '/' : *s;
    }
    *p = *s ? s + 1 : s;
    *d = 0;
    return w;
}

static int not_dots(const struct dirent *e)
{
    return strcmp(e->d_name, ".") != 0 && strcmp(e->d_name, "..") != 0;
}

/* Runs jlha in dir; jlha always exits 0, so whatever it writes to stderr counts as failure */
static int run_jlha(const char *dir, char **argv)
{
    int fds[2], status, failed;
    char c;
    pid_t pid;
    if (pipe(fds) != 0) return 1;
    pid = fork();
    if (pid == 0) {
        dup2(open("/dev/null", O_WRONLY), 1);
        dup2(fds[1], 2);
        close(fds[0]);
        if (chdir(dir) == 0) execvp(argv[0], argv);
        _exit(127);
    }
    close(fds[1]);
    failed = pid < 0 || read(fds[0], &c, 1) > 0;
    close(fds[0]);
    if (pid < 0 || waitpid(pid, &status, 0) < 0 || !WIFEXITED(status) || WEXITSTATUS(status) != 0) failed = 1;
    return failed;
}

int Unlha(int hWnd, const char *szCmdLine, char *szOutput, int dwSize)
{
    char *line = strdup(szCmdLine), *p = line, *cmd, *word, *archive = NULL, *dir = NULL;
    char **argv;
    struct dirent **names = NULL;
    int n = 0, i, result = 1;

    cmd = next_word(&p);
    while ((word = next_word(&p)) != NULL) {
        if (word[0] == '-') continue;
        if (!archive) archive = word;
        else if (!dir) dir = word;
    }
    if (cmd && archive && dir && strcmp(cmd, "a") == 0) {
        n = scandir(dir, &names, not_dots, alphasort);
        if (n > 0) {
            argv = calloc(n + 4, sizeof(char *));
            argv[0] = "jlha";
            argv[1] = "ay";
            argv[2] = archive;
            for (i = 0; i < n; i++) argv[3 + i] = names[i]->d_name;
            result = run_jlha(dir, argv);
            free(argv);
        }
    } else if (cmd && archive && dir && strcmp(cmd, "e") == 0) {
        /* jlha runs in dir, so it is given the archive's full path; it says nothing of a file
         * that is no archive, so nothing unpacked counts as failure */
        char *full = realpath(archive, NULL);
        char *args[] = { "jlha", "xfy", full, NULL };
        mkdir(dir, 0777);
        result = full == NULL || run_jlha(dir, args) || (n = scandir(dir, &names, not_dots, alphasort)) <= 0;
        free(full);
    }
    for (i = 0; i < n; i++) free(names[i]);
    free(names);
    free(line);
    return result;
}
