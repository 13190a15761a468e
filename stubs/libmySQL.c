/* Stand-in for Windows' libmySQL.dll under Mono: hands MangoRestart's five calls on to
 * Debian's MariaDB client, libmariadb.so.3. CMysqlSession keeps its handle in a 32-bit
 * Integer, so the real MYSQL pointers stay in a table here and it gets their numbers.
 * Built to libmySQL.so beside MangoRestart.exe. */
#include <dlfcn.h>
#include <pthread.h>
#include <stdlib.h>

static void *client;
static void **handles; /* handle n is handles[n - 1] */
static int handle_count;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static void *real(const char *name)
{
    if (!client) client = dlopen("libmariadb.so.3", RTLD_NOW);
    return client ? dlsym(client, name) : NULL;
}

static void *mysql_of(int handle)
{
    void *mysql = NULL;
    pthread_mutex_lock(&lock);
    if (handle > 0 && handle <= handle_count) mysql = handles[handle - 1];
    pthread_mutex_unlock(&lock);
    return mysql;
}

int mysql_init(int handle)
{
    void *(*init)(void *) = real("mysql_init");
    void *mysql;
    int i;

    if (!init || !(mysql = init(mysql_of(handle)))) return 0;
    pthread_mutex_lock(&lock);
    for (i = 0; i < handle_count && handles[i]; i++) {}
    if (i == handle_count) {
        handles = realloc(handles, ++handle_count * sizeof *handles);
    }
    handles[i] = mysql;
    pthread_mutex_unlock(&lock);
    return i + 1;
}

int mysql_options(int handle, int option, const void *arg)
{
    int (*options)(void *, int, const void *) = real("mysql_options");
    void *mysql = mysql_of(handle);
    return options && mysql ? options(mysql, option, arg) : 1;
}

int mysql_real_connect(int handle, const char *host, const char *user, const char *password,
                       const char *db, int port, const char *socket, int flags)
{
    void *(*connect)(void *, const char *, const char *, const char *, const char *, unsigned int,
                     const char *, unsigned long) = real("mysql_real_connect");
    void *mysql = mysql_of(handle);
    if (!connect || !mysql) return 0;
    return connect(mysql, host, user, password, db, (unsigned int)port, socket, (unsigned long)flags) ? handle : 0;
}

int mysql_ping(int handle)
{
    int (*ping)(void *) = real("mysql_ping");
    void *mysql = mysql_of(handle);
    return ping && mysql ? ping(mysql) : 1;
}

void mysql_close(int handle)
{
    void (*close)(void *) = real("mysql_close");
    void *mysql = mysql_of(handle);
    if (!close || !mysql) return;
    close(mysql);
    pthread_mutex_lock(&lock);
    handles[handle - 1] = NULL;
    pthread_mutex_unlock(&lock);
}
