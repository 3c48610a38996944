/* Stand-in for the David API's native export DVEmlFromMailItem (DvApi32), see README.md.
 * It copies the mail item's .eml file to a new temporary .eml and writes that file's path,
 * NUL-terminated, into the caller's 260-character buffer. Mono hands the MailItem over as a
 * pointer to its one marshalled field, the item file's path. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

struct mail_item { const char *path; };

long long DVEmlFromMailItem(const struct mail_item *item, char *buffer)
{
    const char *folder = getenv("TMPDIR");
    char name[260];
    char block[4096];
    size_t size;
    int ok = 1;
    FILE *in, *out;
    int fd;

    snprintf(name, sizeof name, "%s/dveml-XXXXXX.eml", folder && *folder ? folder : "/tmp");
    if (item == NULL || item->path == NULL || (in = fopen(item->path, "rb")) == NULL)
        return 0;
    if ((fd = mkstemps(name, 4)) < 0 || (out = fdopen(fd, "wb")) == NULL) {
        fclose(in);
        return 0;
    }
    while ((size = fread(block, 1, sizeof block, in)) > 0)
        ok &= fwrite(block, 1, size, out) == size;
    fclose(in);
    if (fclose(out) != 0 || !ok) {
        remove(name);
        return 0;
    }
    strcpy(buffer, name);
    return 1;
}
