/* Stand-in for encrypt.dll, the Windows PGP-style encryption library the official output calls as
 * encrypt(input, output, logfile, recipientId, pubRing, comments). Built as the native library
 * bin/encrypt.dll and mapped to that file with a Mono dllmap (001_IDEP/src/App.config). It does no
 * cryptography: it writes the input file between an armour-like header (naming the recipient key
 * and the comments) and footer into the output file, adds a line to the log file and returns 0 as
 * the real library does on success (non-zero on failure). */
#include <stdio.h>

int encrypt(const char *input, const char *output, const char *logfile,
            const char *recipient, const char *pubring, const char *comments)
{
    FILE *in = fopen(input, "rb");
    if (!in) return 1;
    FILE *out = fopen(output, "wb");
    if (!out) { fclose(in); return 2; }
    fprintf(out, "-----BEGIN STAND-IN ENCRYPTED MESSAGE-----\nRecipient: %s\nComment: %s\n\n",
            recipient ? recipient : "", comments ? comments : "");
    char buf[8192];
    size_t n;
    while ((n = fread(buf, 1, sizeof buf, in)) > 0) fwrite(buf, 1, n, out);
    fprintf(out, "\n-----END STAND-IN ENCRYPTED MESSAGE-----\n");
    fclose(in);
    fclose(out);
    if (logfile && *logfile) {
        FILE *log = fopen(logfile, "a");
        if (log) {
            fprintf(log, "encrypt %s -> %s for %s (key ring %s)\n", input, output,
                    recipient ? recipient : "", pubring ? pubring : "");
            fclose(log);
        }
    }
    return 0;
}
