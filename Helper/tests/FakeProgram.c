/* A stand-in main program, service or LiveUpdate.exe for the tests: it appends its
   arguments as one line to <itself>.args and stays until it is killed (at most 60 s). */
#include <stdio.h>
#include <unistd.h>

int main(int argc, char **argv)
{
    char path[4096];
    int i;
    FILE *f;
    snprintf(path, sizeof path, "%s.args", argv[0]);
    f = fopen(path, "a");
    for (i = 1; f && i < argc; i++)
        fprintf(f, i > 1 ? " %s" : "%s", argv[i]);
    if (f) {
        fputc('\n', f);
        fclose(f);
    }
    sleep(60);
    return 0;
}
