/* Stand-in for the text database's native library "tdb" (built as libtdb.so):
   only TdbVersion, which the demo calls. */
#include <string.h>

#define TDB_VERSION "1.0-stub"

/* Writes the version text, cut to fit and ended by a NUL, into the caller's buffer.
   Returns 0, or -1 and writes nothing when the session handle is not a logged-on one. */
int TdbVersion(int hTdb, char *lpcBaseVers, short shMaxLenBaseVers)
{
    if (hTdb == 0 || shMaxLenBaseVers <= 0)
        return -1;
    strncpy(lpcBaseVers, TDB_VERSION, shMaxLenBaseVers - 1);
    lpcBaseVers[shMaxLenBaseVers - 1] = '\0';
    return 0;
}
