/* Stand-in for vncwraplib.dll, the VNC server library, for Mono on Linux. It serves no screen: each
   call is written with its arguments as a line to vncwraplib.log in the working folder.
   CheckRegistration is a licence check and always refuses. Found as libvncwraplib.so (stubs/run). */
#include <stdarg.h>
#include <stdio.h>

typedef int (*ServerStatusCallback)(int status);

static int server_port;

static void logline(const char *fmt, ...)
{
    va_list ap;
    FILE *f = fopen("vncwraplib.log", "a");
    if (!f) return;
    va_start(ap, fmt);
    vfprintf(f, fmt, ap);
    va_end(ap);
    fputc('\n', f);
    fclose(f);
}

int CheckRegistration(const char *user, const char *key)
{
    logline("CheckRegistration user=%s refused", user ? user : "");
    return 0;
}

int HttpTunnelConfiguration(int enable, const char *server, int port, int in_port, int out_port)
{
    logline("HttpTunnelConfiguration enable=%d server=%s port=%d bypassIn=%d bypassOut=%d",
            enable, server ? server : "", port, in_port, out_port);
    return 1;
}

int StartServer(const char *password, int port, ServerStatusCallback callback, int view_mode)
{
    server_port = port;
    logline("StartServer port=%d viewMode=%d started", port, view_mode);
    return 1;
}

int StopServer(void)
{
    logline("StopServer port=%d", server_port);
    return 1;
}

int DisconnectAllClients(void)
{
    logline("DisconnectAllClients");
    return 1;
}
