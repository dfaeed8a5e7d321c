/* Replacement for the four PSDirect.dll calls PSHelper (008) makes, over Ghostscript (the gs
 * program) and libcups (not the original library's code). Mono loads it as libPSDirect.so from the
 * program's folder. Strings arrive as UTF-16 (CharSet.Unicode). Each call that prints or converts
 * appends one tab-separated line to the stand-ins' journal (HELPER_STUB_JOURNAL). */
#include <cups/cups.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/wait.h>
#include <unistd.h>

/* UTF-16 to a malloc'd UTF-8 string. */
static char *utf8(const uint16_t *s)
{
    size_t n = 0, i = 0;
    char *out, *p;
    while (s && s[n])
        n++;
    p = out = malloc(n * 3 + 1);
    for (; i < n; i++) {
        uint32_t c = s[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && s[i + 1] >= 0xDC00 && s[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (s[++i] - 0xDC00);
        if (c < 0x80) *p++ = c;
        else if (c < 0x800) { *p++ = 0xC0 | c >> 6; *p++ = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { *p++ = 0xE0 | c >> 12; *p++ = 0x80 | (c >> 6 & 0x3F); *p++ = 0x80 | (c & 0x3F); }
        else { *p++ = 0xF0 | c >> 18; *p++ = 0x80 | (c >> 12 & 0x3F); *p++ = 0x80 | (c >> 6 & 0x3F); *p++ = 0x80 | (c & 0x3F); }
    }
    *p = 0;
    return out;
}

static void journal(const char *line)
{
    const char *path = getenv("HELPER_STUB_JOURNAL");
    char def[4096];
    FILE *f;
    if (!path || !*path) {
        snprintf(def, sizeof(def), "%s/helper-stubs-journal.txt", getenv("TMPDIR") ? getenv("TMPDIR") : "/tmp");
        path = def;
    }
    if ((f = fopen(path, "a"))) {
        fprintf(f, "%s\n", line);
        fclose(f);
    }
}

/* Runs gs with the given arguments (NULL-terminated); 0 when it succeeds. */
static int run_gs(char **argv)
{
    int status;
    pid_t pid = fork();
    if (pid == 0) {
        execvp("gs", argv);
        _exit(127);
    }
    if (pid < 0 || waitpid(pid, &status, 0) != pid)
        return -1;
    return WIFEXITED(status) ? WEXITSTATUS(status) : -1;
}

/* Pages of a PostScript file Ghostscript wrote (its %%Page: comments). */
static int ps_pages(const char *file)
{
    char line[1024];
    int n = 0;
    FILE *f = fopen(file, "r");
    if (!f)
        return 0;
    while (fgets(line, sizeof(line), f))
        n += strncmp(line, "%%Page:", 7) == 0;
    fclose(f);
    return n;
}

/* One CUPS job; its id, 0 on failure. */
static int print_job(const char *printer, const char *file, const char *title, int copies)
{
    cups_option_t *options = NULL;
    int n = 0, job;
    char text[16];
    if (copies > 0) {
        snprintf(text, sizeof(text), "%d", copies);
        n = cupsAddOption("copies", text, n, &options);
    }
    job = cupsPrintFile(printer, file, title, n, options);
    cupsFreeOptions(n, options);
    return job;
}

static const char *base_name(const char *path)
{
    const char *p = strrchr(path, '/');
    return p ? p + 1 : path;
}

/* Nonzero for a CUPS printer whose driver takes PostScript: it has a PPD without *cupsFilter
 * lines (a filter there turns the jobs into another language). A raw queue has no PPD. */
int IsPSPrinter(const uint16_t *printerName)
{
    char *name = utf8(printerName), resource[1024], ppd[] = "/tmp/psdirect-XXXXXX", line[1024];
    int fd = mkstemp(ppd), ps = 0;
    FILE *f;
    snprintf(resource, sizeof(resource), "/printers/%s.ppd", name);
    if (fd >= 0 && cupsGetFd(CUPS_HTTP_DEFAULT, resource, fd) == HTTP_STATUS_OK && (f = fopen(ppd, "r"))) {
        ps = 1;
        while (fgets(line, sizeof(line), f))
            if (strncmp(line, "*cupsFilter", 11) == 0)
                ps = 0;
        fclose(f);
    }
    if (fd >= 0) {
        close(fd);
        unlink(ppd);
    }
    free(name);
    return ps;
}

/* Sends the PostScript file as it is as one job; nonzero on success. */
int PS2Printer(const uint16_t *printerName, const uint16_t *psFile, int copies)
{
    char *name = utf8(printerName), *file = utf8(psFile), line[8192];
    int job = access(file, R_OK) == 0 ? print_job(name, file, base_name(file), copies) : 0;
    snprintf(line, sizeof(line), "PS2Printer\tPrinter=%s\tFile=%s\tCopies=%d\tJob=%d", name, file, copies, job);
    journal(line);
    free(name);
    free(file);
    return job != 0;
}

/* Renders pages from..to (0 = from the first; -1 = to the last, -2 = to the one before, ...) with
 * Ghostscript, in colour or grey, and prints them as one job; 0 on success. A range outside the
 * document prints nothing and fails. */
int GSPrintFile(const uint16_t *printerName, const uint16_t *psFile, int from, int to, int copies, int color)
{
    char *name = utf8(printerName), *file = utf8(psFile), line[8192], out[] = "/tmp/psdirect-XXXXXX";
    char first[32], last[32], output[64], *argv[12] = {"gs", "-q", "-dSAFER", "-sDEVICE=ps2write", output, file, NULL};
    int fd = mkstemp(out), total = 0, pages = 0, job = 0, n = 4;
    snprintf(output, sizeof(output), "-o%s", out);
    /* The document's pages first, for a range counted from the end and for the bounds. */
    if (fd >= 0 && run_gs(argv) == 0)
        total = ps_pages(out);
    if (from < 1)
        from = 1;
    if (to < 0 || to > total)
        to = to < 0 ? total + 1 + to : total;
    snprintf(first, sizeof(first), "-dFirstPage=%d", from);
    snprintf(last, sizeof(last), "-dLastPage=%d", to);
    argv[n++] = first;
    argv[n++] = last;
    if (!color) {
        argv[n++] = "-sColorConversionStrategy=Gray";
        argv[n++] = "-dProcessColorModel=/DeviceGray";
    }
    argv[n++] = output;
    argv[n++] = file;
    argv[n] = NULL;
    if (from <= to && run_gs(argv) == 0 && (pages = ps_pages(out)) > 0)
        job = print_job(name, out, base_name(file), copies);
    snprintf(line, sizeof(line), "GSPrintFile\tPrinter=%s\tFile=%s\tFrom=%d\tTo=%d\tCopies=%d\tColor=%d\tPages=%d\tJob=%d",
        name, file, from, to, copies, color != 0, pages, job);
    journal(line);
    if (fd >= 0) {
        close(fd);
        unlink(out);
    }
    free(name);
    free(file);
    return job ? 0 : 1;
}

/* Converts with Ghostscript to pdf, ps, png, jpeg or tiff (a png or jpeg holds the first page);
 * 0 on success. */
int GSConvertFile(const uint16_t *outputFormat, const uint16_t *srcFile, const uint16_t *dstFile)
{
    static const char *formats[][3] = {{"pdf", "pdfwrite", ""}, {"ps", "ps2write", ""}, {"png", "png16m", "1"},
        {"jpg", "jpeg", "1"}, {"jpeg", "jpeg", "1"}, {"tif", "tiff24nc", ""}, {"tiff", "tiff24nc", ""}};
    char *format = utf8(outputFormat), *src = utf8(srcFile), *dst = utf8(dstFile), line[8192];
    char device[64], *output = malloc(strlen(dst) * 2 + 3), *o, *d;
    int i, rc = -1;
    for (i = 0; i < 7; i++)
        if (strcasecmp(format, formats[i][0]) == 0) {
            char *argv[] = {"gs", "-q", "-dSAFER", device, output, src, NULL, NULL, NULL};
            snprintf(device, sizeof(device), "-sDEVICE=%s", formats[i][1]);
            for (strcpy(output, "-o"), o = output + 2, d = dst; *d; d++) /* gs reads % as a page number */
                if ((*o++ = *d) == '%')
                    *o++ = '%';
            *o = 0;
            if (*formats[i][2]) {
                argv[5] = "-dFirstPage=1";
                argv[6] = "-dLastPage=1";
                argv[7] = src;
            }
            rc = run_gs(argv);
            break;
        }
    snprintf(line, sizeof(line), "GSConvertFile\tFormat=%s\tSource=%s\tDestination=%s\tResult=%d", format, src, dst, rc);
    journal(line);
    free(format);
    free(src);
    free(dst);
    free(output);
    return rc == 0 ? 0 : 1;
}
