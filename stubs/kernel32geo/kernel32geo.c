/* Stand-in for kernel32.dll's GetUserGeoID and GetGeoInfoA (the user's location) on Linux, reached through a
   Mono dllmap in the program's .config. The location is IXVEVO_GEO ("en-US"), else the locale in LC_ALL/LANG
   ("en_US.UTF-8" gives "en-US"), else "en-US". Only GEO_RFC1766 (6) is answered; GetUserGeoID gives 244 (the US
   id) for any location, as the callers only pass it back. Build: gcc -shared -fPIC -o libixkernel32geo.so kernel32geo.c */
#include <stdlib.h>
#include <string.h>
#include <ctype.h>

int GetUserGeoID(int geoClass) { return 244; }

int GetGeoInfoA(int geoId, int geoType, char *data, int cchData, int langId)
{
    char tag[16] = "en-US";
    const char *src = getenv("IXVEVO_GEO");
    if (!src || !*src) src = getenv("LC_ALL");
    if (!src || !*src) src = getenv("LANG");
    if (src && isalpha((unsigned char)src[0]) && isalpha((unsigned char)src[1]) && (src[2] == '_' || src[2] == '-')
        && isalpha((unsigned char)src[3]) && isalpha((unsigned char)src[4])) {
        tag[0] = tolower(src[0]); tag[1] = tolower(src[1]); tag[2] = '-';
        tag[3] = toupper(src[3]); tag[4] = toupper(src[4]); tag[5] = 0;
    }
    if (geoType != 6) return 0;
    int n = (int)strlen(tag) + 1;
    if (data == NULL || cchData == 0) return n;
    if (cchData < n) return 0;
    memcpy(data, tag, n);
    return n;
}
