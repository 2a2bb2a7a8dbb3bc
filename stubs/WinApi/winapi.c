/* Stand-in for the two Windows API entries the suite calls that Mono lacks:
 * kernel32 GetLocaleInfo (date and time separators of the user's locale) and
 * user32 GetInputState (is user input waiting).  Mapped in by <dllmap> in the
 * calling assembly's .dll.config; built by the project that uses it. */
#include <langinfo.h>
#include <locale.h>
#include <string.h>

#define LOCALE_SDATE 29
#define LOCALE_STIME 30

/* First separator character of a strftime format such as "%m/%d/%y". */
static char separator_of(const char *fmt, char fallback)
{
    for (; fmt && *fmt; fmt++) {
        if (*fmt == '%') { if (fmt[1]) fmt++; continue; }
        return *fmt;
    }
    return fallback;
}

int GetLocaleInfoA(int locale, int lctype, char *data, int cch)
{
    char sep;
    (void)locale;
    setlocale(LC_TIME, "");
    if (lctype == LOCALE_SDATE)
        sep = separator_of(nl_langinfo(D_FMT), '/');
    else if (lctype == LOCALE_STIME)
        sep = separator_of(nl_langinfo(T_FMT), ':');
    else
        return 0;
    if (cch == 0)
        return 2;
    if (cch < 2 || !data)
        return 0;
    data[0] = sep;
    data[1] = '\0';
    return 2;
}

int GetLocaleInfoW(int locale, int lctype, unsigned short *data, int cch)
{
    char buf[2];
    int n = GetLocaleInfoA(locale, lctype, buf, 2);
    if (n && cch >= 2 && data) { data[0] = (unsigned char)buf[0]; data[1] = 0; }
    return n;
}

/* No Windows message queue here: no input is ever pending. */
int GetInputState(void)
{
    return 0;
}
