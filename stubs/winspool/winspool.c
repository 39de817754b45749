/* Stand-in for the Windows spooler (winspool.drv) and the printer behind it (not the project's
 * own code). OpenPrinter succeeds for any non-empty printer name; each document's bytes are
 * appended unchanged to "<printer name>.prn" in the folder named by WINSPOOL_DIR, else the
 * current folder. Reached from Mono through the dllmap in EscPosDrucker.dll.config. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef struct {
    char *path;
    FILE *file;
} printer;

int OpenPrinterA(const char *name, printer **handle, void *defaults)
{
    (void)defaults;
    if (!name || !*name || !handle)
        return 0;
    const char *dir = getenv("WINSPOOL_DIR");
    if (!dir || !*dir)
        dir = ".";
    printer *p = calloc(1, sizeof *p);
    p->path = malloc(strlen(dir) + strlen(name) + 6);
    sprintf(p->path, "%s/%s.prn", dir, name);
    *handle = p;
    return 1;
}

int StartDocPrinterA(printer *p, int level, void *docinfo)
{
    (void)level; (void)docinfo;
    if (!p || p->file)
        return 0;
    p->file = fopen(p->path, "ab");
    return p->file ? 1 : 0;
}

int StartPagePrinter(printer *p) { return p && p->file ? 1 : 0; }

int WritePrinter(printer *p, const void *bytes, int count, int *written)
{
    if (!p || !p->file || count < 0)
        return 0;
    *written = (int)fwrite(bytes, 1, (size_t)count, p->file);
    return *written == count;
}

int EndPagePrinter(printer *p) { return p && p->file ? 1 : 0; }

int EndDocPrinter(printer *p)
{
    if (!p || !p->file)
        return 0;
    int ok = fclose(p->file) == 0;
    p->file = NULL;
    return ok;
}

int ClosePrinter(printer *p)
{
    if (!p)
        return 0;
    if (p->file)
        fclose(p->file);
    free(p->path);
    free(p);
    return 1;
}
