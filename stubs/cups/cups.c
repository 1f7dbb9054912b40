/* Stand-in for the CUPS client library (libcups.so.2), which Mono's System.Drawing asks for the
   installed printers: they are the names in $PRINTERS, separated by spaces, and the first is the
   default. There is no print server behind it; printing itself goes to the GemBox stand-ins. */
#include <stdlib.h>
#include <string.h>

typedef struct {
    char *name, *value;
} cups_option_t;

typedef struct {
    char *name, *instance;
    int is_default;
    int num_options;
    cups_option_t *options;
} cups_dest_t;

const char *cupsGetDefault(void)
{
    return NULL;
}

int cupsGetDests(cups_dest_t **dests)
{
    const char *list = getenv("PRINTERS");
    char *copy = strdup(list ? list : ""), *save = NULL, *name;
    int n = 0;

    *dests = NULL;
    for (name = strtok_r(copy, " ", &save); name; name = strtok_r(NULL, " ", &save)) {
        *dests = realloc(*dests, sizeof(cups_dest_t) * (n + 1));
        memset(&(*dests)[n], 0, sizeof(cups_dest_t));
        (*dests)[n].name = strdup(name);
        (*dests)[n].is_default = n == 0;
        n++;
    }
    free(copy);
    return n;
}

void cupsFreeDests(int num_dests, cups_dest_t *dests)
{
    for (int i = 0; i < num_dests; i++)
        free(dests[i].name);
    free(dests);
}

const char *cupsGetPPD(const char *printer)
{
    (void)printer;
    return NULL;
}
