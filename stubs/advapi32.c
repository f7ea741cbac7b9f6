/* Stand-in for the service control manager of Windows' advapi32.dll, so that QM Network Server
   Control runs under Mono on Linux. A service is installed when an executable of its name stands
   in the folder that STUB_SERVICES names; it runs while a process of that executable lives. */
#define _GNU_SOURCE
#include <dirent.h>
#include <errno.h>
#include <fcntl.h>
#include <limits.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/wait.h>
#include <unistd.h>

typedef struct {
	int dwServiceType, dwCurrentState, dwControlsAccepted, dwWin32ExitCode,
	    dwServiceSpecificExitCode, dwCheckPoint, dwWaitHint;
} SERVICE_STATUS;

/* kernel32 */
int SetLastError(int code);
int OpenProcess(int dwDesiredAccess, int bInheritHandle, int dwProcessId);
int CloseHandle(int hObject);

/* Handle 1 is the service control manager; a service's handle is its index here, plus 2. */
#define MAX_SERVICES 16
static struct service {
	int used, stopping;
	char path[PATH_MAX];
} services[MAX_SERVICES];

static struct service *service_of(int h)
{
	return h > 1 && h <= MAX_SERVICES + 1 && services[h - 2].used ? &services[h - 2] : NULL;
}

/* The live process that runs PATH, as its program or as the script of its interpreter. */
static int service_pid(const char *path)
{
	char file[64], buf[PATH_MAX * 2];
	struct dirent *d;
	DIR *dir = opendir("/proc");
	int pid, h, found = 0;
	size_t n;
	FILE *f;

	while (dir && !found && (d = readdir(dir))) {
		if ((pid = atoi(d->d_name)) <= 0)
			continue;
		snprintf(file, sizeof file, "/proc/%d/cmdline", pid);
		if (!(f = fopen(file, "r")))
			continue;
		n = fread(buf, 1, sizeof buf - 1, f);
		fclose(f);
		buf[n] = 0;
		if (strcmp(buf, path) && (strlen(buf) + 1 >= n || strcmp(buf + strlen(buf) + 1, path)))
			continue;
		/* OpenProcess opens a live process only, not a zombie. */
		if ((h = OpenProcess(0, 0, pid))) {
			CloseHandle(h);
			found = pid;
		}
	}
	if (dir)
		closedir(dir);
	return found;
}

static void fill_status(struct service *s, SERVICE_STATUS *st)
{
	int running = service_pid(s->path) != 0;

	s->stopping &= running;
	memset(st, 0, sizeof *st);
	st->dwServiceType = 0x10; /* SERVICE_WIN32_OWN_PROCESS */
	st->dwCurrentState = !running ? 1 : s->stopping ? 3 : 4; /* STOPPED, STOP_PENDING, RUNNING */
	st->dwControlsAccepted = running && !s->stopping; /* SERVICE_ACCEPT_STOP */
}

int OpenSCManagerW(const unsigned short *lpMachineName, const unsigned short *lpDatabaseName,
		   int dwDesiredAccess)
{
	return 1;
}

int OpenServiceA(int hSCManager, const char *lpServiceName, int dwDesiredAccess)
{
	const char *dir = getenv("STUB_SERVICES");
	int i;

	if (hSCManager != 1)
		return SetLastError(6); /* ERROR_INVALID_HANDLE */
	for (i = 0; i < MAX_SERVICES && services[i].used; i++)
		;
	if (i == MAX_SERVICES)
		return SetLastError(4); /* ERROR_TOO_MANY_OPEN_FILES */
	snprintf(services[i].path, PATH_MAX, "%s/%s", dir ? dir : "", lpServiceName);
	if (!dir || strchr(lpServiceName, '/') || access(services[i].path, X_OK))
		return SetLastError(1060); /* ERROR_SERVICE_DOES_NOT_EXIST */
	services[i].used = 1;
	services[i].stopping = 0;
	return i + 2;
}

/* Runs the service's program detached, so that it outlives this process as a service does. */
int StartServiceA(int hService, int dwNumServiceArgs, int lpServiceArgVectors)
{
	struct service *s = service_of(hService);
	int fd[2], err = 0;
	pid_t child;

	if (!s)
		return SetLastError(6); /* ERROR_INVALID_HANDLE */
	if (service_pid(s->path))
		return SetLastError(1056); /* ERROR_SERVICE_ALREADY_RUNNING */
	if (pipe2(fd, O_CLOEXEC))
		return SetLastError(8); /* ERROR_NOT_ENOUGH_MEMORY */
	if ((child = fork()) == 0) {
		setsid();
		if (fork() == 0) {
			dup2(open("/dev/null", O_RDWR), 0);
			dup2(0, 1);
			dup2(0, 2);
			close_range(3, fd[1] - 1, 0);
			closefrom(fd[1] + 1);
			execl(s->path, s->path, (char *)NULL);
			err = 1053; /* ERROR_SERVICE_REQUEST_TIMEOUT: the service did not start */
			write(fd[1], &err, sizeof err);
		}
		_exit(0);
	}
	close(fd[1]);
	/* The pipe closes when the program has started, or carries the error when it could not. */
	while (child > 0 && read(fd[0], &err, sizeof err) < 0 && errno == EINTR)
		;
	close(fd[0]);
	while (child > 0 && waitpid(child, NULL, 0) < 0 && errno == EINTR)
		;
	s->stopping = 0;
	return child < 0 ? SetLastError(8) : err ? SetLastError(err) : 1;
}

int QueryServiceStatus(int hService, SERVICE_STATUS *lpServiceStatus)
{
	struct service *s = service_of(hService);

	if (!s)
		return SetLastError(6); /* ERROR_INVALID_HANDLE */
	fill_status(s, lpServiceStatus);
	return 1;
}

/* Only SERVICE_CONTROL_STOP is known: it asks the service's process to end. */
int ControlService(int hService, int dwControl, SERVICE_STATUS *lpServiceStatus)
{
	struct service *s = service_of(hService);
	int pid;

	if (!s)
		return SetLastError(6); /* ERROR_INVALID_HANDLE */
	if (dwControl != 1)
		return SetLastError(1052); /* ERROR_INVALID_SERVICE_CONTROL */
	if (!(pid = service_pid(s->path)) || kill(pid, SIGTERM))
		return SetLastError(1062); /* ERROR_SERVICE_NOT_ACTIVE */
	s->stopping = 1;
	fill_status(s, lpServiceStatus);
	return 1;
}

int CloseServiceHandle(int hSCObject)
{
	struct service *s = service_of(hSCObject);

	if (!s && hSCObject != 1)
		return SetLastError(6); /* ERROR_INVALID_HANDLE */
	if (s)
		s->used = 0;
	return 1;
}
