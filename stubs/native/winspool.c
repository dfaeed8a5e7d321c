/* Replacement for the few winspool.drv calls CPrinterInfo makes, over libcups (not Windows code).
 * Mono loads it as libwinspool.drv.so from the program's folder. Strings are UTF-8 char*, the way
 * Mono marshals the LPTStr fields of PRINTER_INFO_2. Handles are small numbers, since the callers
 * keep them in an Integer. */
#include <cups/cups.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

#define MAX_HANDLES 64
static char *handles[MAX_HANDLES];

typedef struct {
    char *pServerName, *pPrinterName, *pShareName, *pPortName, *pDriverName, *pComment, *pLocation;
    void *pDevMode;
    char *pSepFile, *pPrintProcessor, *pDatatype, *pParameters;
    void *pSecurityDescriptor;
    int32_t Attributes, Priority, DefaultPriority, StartTime, UntilTime, Status, cJobs, AveragePPM;
} PRINTER_INFO_2;

static cups_dest_t *find_dest(const char *name, cups_dest_t **dests, int *count)
{
    *count = cupsGetDests(dests);
    return name ? cupsGetDest(name, NULL, *count, *dests) : NULL;
}

/* Fails for a printer CUPS does not know. */
int OpenPrinterA(const char *name, intptr_t *phPrinter, void *pDefault)
{
    cups_dest_t *dests;
    int count, i;
    cups_dest_t *dest = find_dest(name, &dests, &count);
    cupsFreeDests(count, dests);
    if (!dest || !phPrinter)
        return 0;
    for (i = 0; i < MAX_HANDLES; i++)
        if (!handles[i]) {
            handles[i] = strdup(name);
            *phPrinter = i + 1;
            return 1;
        }
    return 0;
}

int ClosePrinter(intptr_t hPrinter)
{
    if (hPrinter < 1 || hPrinter > MAX_HANDLES || !handles[hPrinter - 1])
        return 0;
    free(handles[hPrinter - 1]);
    handles[hPrinter - 1] = NULL;
    return 1;
}

/* Level 2 only: name, port (the device URI), driver (make and model), comment, location. With too
 * small a buffer it only reports the size needed. */
int GetPrinterW(intptr_t hPrinter, int level, void *pPrinter, int cbBuf, int *pcbNeeded)
{
    cups_dest_t *dests;
    int count, ok = 0;
    if (level != 2 || hPrinter < 1 || hPrinter > MAX_HANDLES || !handles[hPrinter - 1])
        return 0;
    cups_dest_t *dest = find_dest(handles[hPrinter - 1], &dests, &count);
    if (dest) {
        const char *values[] = {"", dest->name, "", cupsGetOption("device-uri", dest->num_options, dest->options),
            cupsGetOption("printer-make-and-model", dest->num_options, dest->options),
            cupsGetOption("printer-info", dest->num_options, dest->options),
            cupsGetOption("printer-location", dest->num_options, dest->options), "", "", "RAW", ""};
        char **fields[] = {NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL};
        int needed = sizeof(PRINTER_INFO_2), i;
        for (i = 0; i < 11; i++)
            needed += strlen(values[i] ? values[i] : "") + 1;
        if (pcbNeeded)
            *pcbNeeded = needed;
        if (pPrinter && cbBuf >= needed) {
            PRINTER_INFO_2 *info = pPrinter;
            char *text = (char *)pPrinter + sizeof(PRINTER_INFO_2);
            memset(info, 0, sizeof(*info));
            fields[0] = &info->pServerName; fields[1] = &info->pPrinterName; fields[2] = &info->pShareName;
            fields[3] = &info->pPortName; fields[4] = &info->pDriverName; fields[5] = &info->pComment;
            fields[6] = &info->pLocation; fields[7] = &info->pSepFile; fields[8] = &info->pPrintProcessor;
            fields[9] = &info->pDatatype; fields[10] = &info->pParameters;
            for (i = 0; i < 11; i++) {
                strcpy(text, values[i] ? values[i] : "");
                *fields[i] = text;
                text += strlen(text) + 1;
            }
            info->Attributes = dest->is_default ? 4 : 0; /* PRINTER_ATTRIBUTE_DEFAULT */
            info->Priority = info->DefaultPriority = 1;
            ok = 1;
        }
    }
    cupsFreeDests(count, dests);
    return ok;
}

/* Makes the printer the CUPS server's default, as lpadmin -d does. */
int SetDefaultPrinterA(const char *name)
{
    char uri[HTTP_MAX_URI];
    ipp_t *request;
    if (!name || !*name)
        return 0;
    httpAssembleURIf(HTTP_URI_CODING_ALL, uri, sizeof(uri), "ipp", NULL, "localhost", 0, "/printers/%s", name);
    request = ippNewRequest(IPP_OP_CUPS_SET_DEFAULT);
    ippAddString(request, IPP_TAG_OPERATION, IPP_TAG_URI, "printer-uri", NULL, uri);
    ippAddString(request, IPP_TAG_OPERATION, IPP_TAG_NAME, "requesting-user-name", NULL, cupsUser());
    ippDelete(cupsDoRequest(CUPS_HTTP_DEFAULT, request, "/admin/"));
    return cupsLastError() <= IPP_STATUS_OK_CONFLICTING;
}
