/* Stand-in for the booking service's native bridge gdbridge.dll, which can't be had here.
 * Built with gcc into libgdbridge.so beside selriNia.exe, where Mono finds it for "gdbridge.dll".
 * Only the four functions selriNia calls. Whoever plays the service uses one folder:
 * $GDBRIDGE_DIR, else ./gdbridge.
 *   in/     the service's requests: each file (CP949 text) is handed to the callback given to
 *           gdl_init, oldest name first, then deleted. Names starting with "." are skipped.
 *   out/    what the program sends: <sequence number>.json, the text up to its NUL.
 *   reply/  <eventId>.json: the service's answer to a request with that eventId (UTF-8).
 */
#include <dirent.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

typedef int (*gdl_callback)(const char *json, unsigned int len);

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static gdl_callback callback;
static int watching;
static unsigned int jobs, sequence;

static const char *folder(void)
{
    const char *dir = getenv("GDBRIDGE_DIR");
    return dir && *dir ? dir : "./gdbridge";
}

/* The whole file with a NUL after it, or NULL. */
static char *read_file(const char *path, long *size)
{
    FILE *f = fopen(path, "rb");
    char *text;
    if (!f)
        return NULL;
    fseek(f, 0, SEEK_END);
    *size = ftell(f);
    rewind(f);
    text = malloc(*size + 1);
    *size = fread(text, 1, *size, f);
    text[*size] = 0;
    fclose(f);
    return text;
}

struct request {
    char *text;
    long size;
};

/* Each request reaches the callback on a thread of its own that ends afterwards: a thread that
 * has run managed code and lives on keeps Mono from ending the program. */
static void *deliver(void *arg)
{
    struct request *request = arg;
    pthread_mutex_lock(&lock);
    gdl_callback cb = callback;
    pthread_mutex_unlock(&lock);
    cb(request->text, (unsigned int)request->size);
    return NULL;
}

static void *watch(void *unused)
{
    char dir[4096], path[8192];
    struct dirent **names;
    struct request request;
    pthread_t thread;
    int i, n;
    for (;;) {
        snprintf(dir, sizeof dir, "%s/in", folder());
        n = scandir(dir, &names, NULL, alphasort);
        for (i = 0; i < n; i++) {
            snprintf(path, sizeof path, "%s/%s", dir, names[i]->d_name);
            request.text = names[i]->d_name[0] == '.' ? NULL : read_file(path, &request.size);
            if (request.text) {
                if (pthread_create(&thread, NULL, deliver, &request) == 0)
                    pthread_join(thread, NULL);
                free(request.text);
                unlink(path);
            }
            free(names[i]);
        }
        if (n >= 0)
            free(names);
        usleep(100000);
    }
    return unused;
}

int gdl_init(unsigned int chartcode, char *hospitalcode, unsigned int inittype, gdl_callback cb)
{
    struct stat st;
    char dir[4096];
    pthread_t thread;
    if (stat(folder(), &st) != 0 || !S_ISDIR(st.st_mode))
        return -1;
    snprintf(dir, sizeof dir, "%s/in", folder());
    mkdir(dir, 0777);
    pthread_mutex_lock(&lock);
    callback = cb;
    if (!watching && pthread_create(&thread, NULL, watch, NULL) == 0) {
        pthread_detach(thread);
        watching = 1;
    }
    pthread_mutex_unlock(&lock);
    return 200;
}

unsigned int gdl_getjobid(char *pid, unsigned int *nlen)
{
    pthread_mutex_lock(&lock);
    unsigned int job = ++jobs;
    pthread_mutex_unlock(&lock);
    *nlen = snprintf(pid, *nlen, "job%u", job);
    return 200;
}

static void write_out(const char *json)
{
    char path[4096];
    FILE *f;
    pthread_mutex_lock(&lock);
    unsigned int n = ++sequence;
    pthread_mutex_unlock(&lock);
    snprintf(path, sizeof path, "%s/out", folder());
    mkdir(path, 0777);
    snprintf(path, sizeof path, "%s/out/%06u.json", folder(), n);
    f = fopen(path, "wb");
    if (f) {
        fputs(json, f);
        fclose(f);
    }
}

unsigned int gdl_sendresponse(char *pjson, unsigned int nlen)
{
    write_out(pjson);
    return 200;
}

void *gdl_sendrequestparam(char *pjson, unsigned short nlen, char *pret, unsigned short *nretlen)
{
    char path[4096];
    char *reply = NULL, *key = strstr(pjson, "\"eventId\"");
    long size = 0;
    write_out(pjson);
    if (key && (key = strchr(key, ':'))) {
        snprintf(path, sizeof path, "%s/reply/%ld.json", folder(), strtol(key + 1, NULL, 10));
        reply = read_file(path, &size);
    }
    if (!reply || !*nretlen)
        size = 0;
    else if (size >= *nretlen)
        size = *nretlen - 1;
    memcpy(pret, reply ? reply : "", size);
    if (*nretlen)
        pret[size] = 0;
    *nretlen = (unsigned short)size;
    free(reply);
    return (void *)(intptr_t)200;
}
