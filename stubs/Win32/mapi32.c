/* Stand-in for the Simple MAPI function MAPISendMail of MAPI32.DLL that Telmevio.Common.MAPI
 * calls: instead of opening a mail program it records each mail (subject, text, attachments, whose
 * files are copied along) as a folder in the folder MAPI_STANDIN_OUTBOX names. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>

typedef struct { int reserved; int flags; int position; char *pathName; char *fileName; void *fileType; } MapiFileDesc;
typedef struct { int reserved; char *subject; char *noteText; char *messageType; char *dateReceived; char *conversationID;
                 int flags; void *originator; int recipCount; void *recips; int fileCount; MapiFileDesc *files; } MapiMessage;

#define SUCCESS_SUCCESS 0
#define MAPI_E_FAILURE 2
#define MAPI_E_ATTACHMENT_NOT_FOUND 11

static int copy(const char *from, const char *to)
{
    char buffer[65536], source[4096], *c;
    size_t n;
    FILE *in, *out;
    /* Paths from Mono may be written with backslashes (MONO_IOMAP maps them for managed code only). */
    snprintf(source, sizeof source, "%s", from);
    for (c = source; *c; c++)
        if (*c == '\\')
            *c = '/';
    in = fopen(source, "rb");
    out = in ? fopen(to, "wb") : NULL;
    if (!out)
    {
        if (in) fclose(in);
        return 0;
    }
    while ((n = fread(buffer, 1, sizeof buffer, in)) > 0)
        fwrite(buffer, 1, n, out);
    fclose(in);
    fclose(out);
    return 1;
}

unsigned long MAPISendMail(void *session, void *uiParam, MapiMessage *message, unsigned long flags, unsigned long reserved)
{
    const char *outbox = getenv("MAPI_STANDIN_OUTBOX");
    char folder[4096], path[4096];
    FILE *mail;
    int i;
    static int sent;
    if (!outbox || !message)
        return MAPI_E_FAILURE;
    mkdir(outbox, 0755);
    snprintf(folder, sizeof folder, "%s/mail-%ld-%d", outbox, (long)time(NULL), ++sent);
    if (mkdir(folder, 0755) != 0)
        return MAPI_E_FAILURE;
    snprintf(path, sizeof path, "%s/mail.txt", folder);
    if (!(mail = fopen(path, "w")))
        return MAPI_E_FAILURE;
    fprintf(mail, "Subject: %s\n", message->subject ? message->subject : "");
    for (i = 0; i < message->fileCount; i++)
    {
        const char *name = message->files[i].fileName ? message->files[i].fileName : strrchr(message->files[i].pathName, '/') + 1;
        snprintf(path, sizeof path, "%s/%s", folder, name);
        fprintf(mail, "Attachment: %s\n", name);
        if (!copy(message->files[i].pathName, path))
        {
            fclose(mail);
            return MAPI_E_ATTACHMENT_NOT_FOUND;
        }
    }
    fprintf(mail, "\n%s\n", message->noteText ? message->noteText : "");
    fclose(mail);
    return SUCCESS_SUCCESS;
}
