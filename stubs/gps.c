/*
 * Stand-in for a GPS receiver on a serial line: writes NMEA GPRMC and GPGGA sentences, computed from
 * the position and the UTC time it is given, into a file or device (the far end of the serial pty
 * pair), one fix a second, the time going on by a second each fix.
 * Usage: gps DEVICE LATITUDE LONGITUDE [YYYY-MM-DDTHH:MM:SS [COUNT]]  (decimal degrees, S and W negative)
 */
#define _GNU_SOURCE
#include <math.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

/* Appends "*XX\r\n", the XOR of the characters between '$' and '*'. */
static void finish(char *s)
{
    unsigned char sum = 0;
    for (const char *p = s + 1; *p; p++) sum ^= (unsigned char)*p;
    sprintf(s + strlen(s), "*%02X\r\n", sum);
}

/* Degrees and minutes: ddmm.mmmm (dddmm.mmmm for a longitude). */
static void dm(char *out, double deg, int width)
{
    double a = fabs(deg);
    int whole = (int)a;
    sprintf(out, "%0*d%07.4f", width, whole, (a - whole) * 60);
}

int main(int argc, char **argv)
{
    if (argc < 4) { fprintf(stderr, "usage: gps DEVICE LATITUDE LONGITUDE [YYYY-MM-DDTHH:MM:SS [COUNT]]\n"); return 2; }
    double lat = atof(argv[2]), lon = atof(argv[3]);
    time_t t = time(NULL);
    if (argc > 4) {
        struct tm tm = {0};
        if (!strptime(argv[4], "%Y-%m-%dT%H:%M:%S", &tm)) { fprintf(stderr, "bad time %s\n", argv[4]); return 2; }
        t = timegm(&tm);
    }
    long count = argc > 5 ? atol(argv[5]) : -1;
    FILE *out = fopen(argv[1], "w");
    if (!out) { perror(argv[1]); return 1; }
    for (long i = 0; count < 0 || i < count; i++, t++) {
        struct tm u;
        char rmc[160], gga[160], la[40], lo[40], hms[16], dmy[16];
        gmtime_r(&t, &u);
        strftime(hms, sizeof hms, "%H%M%S", &u);
        strftime(dmy, sizeof dmy, "%d%m%y", &u);
        dm(la, lat, 2);
        dm(lo, lon, 3);
        sprintf(rmc, "$GPRMC,%s,A,%s,%c,%s,%c,000.0,000.0,%s,,", hms, la, lat < 0 ? 'S' : 'N', lo, lon < 0 ? 'W' : 'E', dmy);
        sprintf(gga, "$GPGGA,%s,%s,%c,%s,%c,1,08,0.9,10.0,M,0.0,M,,", hms, la, lat < 0 ? 'S' : 'N', lo, lon < 0 ? 'W' : 'E');
        finish(rmc);
        finish(gga);
        fputs(rmc, out);
        fputs(gga, out);
        fflush(out);
        if (count < 0 || i + 1 < count) sleep(1);
    }
    fclose(out);
    return 0;
}
