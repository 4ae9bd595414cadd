/*
 * Stand-in for the Windows wininet.dll cookie functions: InternetSetCookie, which ProTrader calls
 * through P/Invoke (PTInternet: the language, country and SessionID cookies of the site), and
 * InternetGetCookie, which the Internet Explorer control's stand-in (stubs/AxSHDocVw) calls to
 * send them with its requests, as the browser shares wininet's cookies. The cookies live in the
 * process, keyed by the host of the address and the cookie's name (no path, no expiry).
 * ProTrader.exe.config and AxSHDocVw.dll.config map wininet.dll to this library; build.sh
 * compiles it (cc -shared -fPIC -o stubs/native/libwininet.so stubs/native/wininet.c).
 */
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define MAX_COOKIES 64
#define MAX_TEXT 512

struct cookie {
    char host[MAX_TEXT];
    char name[MAX_TEXT];
    char value[MAX_TEXT];
};

static struct cookie cookies[MAX_COOKIES];
static int count;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

/* The host of "scheme://host[:port]/path" (or of "host/path"), lower-cased, into host. */
static void host_of(const char *url, char *host)
{
    const char *start = strstr(url, "://");
    size_t n = 0;
    start = start ? start + 3 : url;
    while (start[n] && start[n] != '/' && start[n] != ':' && start[n] != '?' && n < MAX_TEXT - 1) {
        char c = start[n];
        host[n++] = (c >= 'A' && c <= 'Z') ? (char)(c - 'A' + 'a') : c;
    }
    host[n] = '\0';
}

/* Copies text up to the first ';' (or its end), without surrounding spaces. */
static void copy_until_semicolon(char *to, const char *from)
{
    size_t n = 0;
    while (*from == ' ')
        from++;
    while (from[n] && from[n] != ';' && n < MAX_TEXT - 1) {
        to[n] = from[n];
        n++;
    }
    while (n > 0 && to[n - 1] == ' ')
        n--;
    to[n] = '\0';
}

/* Sets the cookie name for the address's host: data is its value (attributes after ';' are
   dropped); without a name, data is "name=value[; attributes]". */
int InternetSetCookie(const char *url, const char *name, const char *data)
{
    struct cookie c;
    int i;
    if (url == NULL || data == NULL)
        return 0;
    host_of(url, c.host);
    if (name != NULL && name[0] != '\0') {
        strncpy(c.name, name, MAX_TEXT - 1);
        c.name[MAX_TEXT - 1] = '\0';
        copy_until_semicolon(c.value, data);
    } else {
        const char *eq = strchr(data, '=');
        size_t n;
        if (eq == NULL)
            return 0;
        n = (size_t)(eq - data) < MAX_TEXT - 1 ? (size_t)(eq - data) : MAX_TEXT - 1;
        memcpy(c.name, data, n);
        c.name[n] = '\0';
        copy_until_semicolon(c.value, eq + 1);
    }
    pthread_mutex_lock(&lock);
    for (i = 0; i < count; i++)
        if (strcmp(cookies[i].host, c.host) == 0 && strcmp(cookies[i].name, c.name) == 0)
            break;
    if (i == MAX_COOKIES) {
        pthread_mutex_unlock(&lock);
        return 0;
    }
    cookies[i] = c;
    if (i == count)
        count++;
    pthread_mutex_unlock(&lock);
    return 1;
}

/* The address's cookies as "name=value; name=value" (only the one named, when a name is given).
   With data NULL, *size gets the length needed; a buffer shorter than that, or no cookie, fails. */
int InternetGetCookie(const char *url, const char *name, char *data, unsigned int *size)
{
    char host[MAX_TEXT];
    char text[MAX_COOKIES * (2 * MAX_TEXT + 2)];
    size_t len = 0;
    int i;
    if (url == NULL || size == NULL)
        return 0;
    host_of(url, host);
    text[0] = '\0';
    pthread_mutex_lock(&lock);
    for (i = 0; i < count; i++) {
        if (strcmp(cookies[i].host, host) != 0)
            continue;
        if (name != NULL && name[0] != '\0' && strcmp(cookies[i].name, name) != 0)
            continue;
        if (len > 0) {
            strcpy(text + len, "; ");
            len += 2;
        }
        len += (size_t)sprintf(text + len, "%s=%s", cookies[i].name, cookies[i].value);
    }
    pthread_mutex_unlock(&lock);
    if (len == 0)
        return 0;
    if (data == NULL) {
        *size = (unsigned int)len + 1;
        return 1;
    }
    if (*size < len + 1) {
        *size = (unsigned int)len + 1;
        return 0;
    }
    memcpy(data, text, len + 1);
    *size = (unsigned int)len;
    return 1;
}
