/* Stand-in for MAPI32.DLL, the Windows Simple MAPI library through which the program hands an
 * e-mail to the default mail client (MAPILogon, MAPISendMail, MAPILogoff). Built as the native
 * library bin/MAPI32.DLL and mapped to that file with a Mono dllmap (001_IDEP/src/App.config).
 * It plays the mail client that sends at once: MAPISendMail records the recipient, subject and
 * attachment in $STUB_LOG (default $TMPDIR/stubs.log) and, when $MAPI_OUTBOX names a folder, copies
 * each attached file there under its attachment name. Returns 0 (SUCCESS_SUCCESS) as MAPI does. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

typedef struct { int reserved; int recipClass; char *name; char *address; int eidSize; void *entryId; } MapiRecipDesc;
typedef struct { int reserved; int flags; int position; char *pathName; char *fileName; void *fileType; } MapiFileDesc;
typedef struct {
    int reserved; char *subject; char *noteText; char *messageType; char *dateReceived;
    char *conversationId; int flags; void *originator; int recipCount; MapiRecipDesc *recips;
    int fileCount; MapiFileDesc *files;
} MapiMessage;

static FILE *stub_log(void)
{
    const char *path = getenv("STUB_LOG");
    char fallback[4096];
    if (!path || !*path) {
        const char *tmp = getenv("TMPDIR");
        snprintf(fallback, sizeof fallback, "%s/stubs.log", tmp && *tmp ? tmp : "/tmp");
        path = fallback;
    }
    return fopen(path, "a");
}

int MAPILogon(void *hwnd, const char *user, const char *password, int flags, int reserved, void **session)
{
    if (session) *session = (void *)1;
    return 0;
}

int MAPILogoff(void *session, void *hwnd, int flags, int reserved)
{
    return 0;
}

int MAPISendMail(void *session, void *hwnd, MapiMessage *message, int flags, int reserved)
{
    FILE *log = stub_log();
    const char *outbox = getenv("MAPI_OUTBOX");
    for (int i = 0; i < message->recipCount; i++)
        if (log) fprintf(log, "MAPISendMail to %s subject %s\n", message->recips[i].name ? message->recips[i].name : "",
                         message->subject ? message->subject : "");
    for (int i = 0; i < message->fileCount; i++) {
        MapiFileDesc *f = &message->files[i];
        if (log) fprintf(log, "MAPISendMail attachment %s as %s\n", f->pathName, f->fileName ? f->fileName : "");
        if (outbox && *outbox && f->pathName) {
            const char *name = f->fileName && *f->fileName ? f->fileName : f->pathName;
            char target[4096];
            snprintf(target, sizeof target, "%s/%s", outbox, name);
            FILE *in = fopen(f->pathName, "rb"), *out = fopen(target, "wb");
            char buf[8192];
            size_t n;
            while (in && out && (n = fread(buf, 1, sizeof buf, in)) > 0) fwrite(buf, 1, n, out);
            if (in) fclose(in);
            if (out) fclose(out);
        }
    }
    if (log) fclose(log);
    return 0;
}
