/* Stand-in for the part of Windows' kernel32.dll that QM Network Server Control calls, so that
   it runs under Mono on Linux. Processes are the live processes of /proc; the Windows version is
   the NT family, or Windows 9x/ME when STUB_WIN9X is set. */
#define _GNU_SOURCE
#include <dirent.h>
#include <errno.h>
#include <signal.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/utsname.h>

typedef struct {
	int dwOSVersionInfoSize, dwMajorVersion, dwMinorVersion, dwBuildNumber, dwPlatformId;
	char szCSDVersion[128];
	short wServicePackMajor, wServicePackMinor, wSuiteMask;
	unsigned char wProductType, wReserved;
} OSVERSIONINFO;

typedef struct {
	int dwSize, cntUsage, th32ProcessID, th32DefaultHeapID, th32ModuleID, cntThreads,
	    th32ParentProcessID, pcPriClassBase, dwFlags;
	char szExeFile[260];
} PROCESSENTRY32;

/* A handle is an index into this table, plus one: a process (pid) or a snapshot (entries). */
#define MAX_HANDLES 64
static struct handle {
	int used, pid, count, next;
	PROCESSENTRY32 *entries;
} handles[MAX_HANDLES];

static __thread int last_error;

/* Mono reads errno as Err.LastDllError after each call; GetLastError reads the same code. */
int SetLastError(int code)
{
	last_error = code;
	errno = code;
	return 0;
}

int GetLastError(void)
{
	return last_error;
}

static struct handle *handle_of(int h)
{
	return h > 0 && h <= MAX_HANDLES && handles[h - 1].used ? &handles[h - 1] : NULL;
}

static int new_handle(int pid, PROCESSENTRY32 *entries, int count)
{
	for (int i = 0; i < MAX_HANDLES; i++)
		if (!handles[i].used) {
			handles[i] = (struct handle){1, pid, count, 0, entries};
			return i + 1;
		}
	free(entries);
	return SetLastError(4); /* ERROR_TOO_MANY_OPEN_FILES */
}

/* Reads /proc/PID/stat into E; returns 0 when the process is gone or a zombie. */
static int read_process(int pid, PROCESSENTRY32 *e)
{
	char path[64], buf[1024], *name, *end;
	char state;
	FILE *f;
	size_t n;

	snprintf(path, sizeof path, "/proc/%d/stat", pid);
	if (!(f = fopen(path, "r")))
		return 0;
	n = fread(buf, 1, sizeof buf - 1, f);
	fclose(f);
	buf[n] = 0;
	name = strchr(buf, '(');
	end = strrchr(buf, ')');
	if (!name || !end)
		return 0;
	memset(e, 0, sizeof *e);
	e->dwSize = sizeof *e;
	e->th32ProcessID = pid;
	snprintf(e->szExeFile, sizeof e->szExeFile, "%.*s", (int)(end - name - 1), name + 1);
	/* After the name: state, ppid, then 16 more fields before num_threads. */
	if (sscanf(end + 2, "%c %d %*s %*s %*s %*s %*s %*s %*s %*s %*s %*s %*s %*s %*s %*s %*s %d",
		   &state, &e->th32ParentProcessID, &e->cntThreads) != 3)
		return 0;
	return state != 'Z';
}

int GetVersionExA(OSVERSIONINFO *info)
{
	struct utsname u;

	if (info->dwOSVersionInfoSize != 148 && info->dwOSVersionInfoSize != sizeof *info)
		return SetLastError(122); /* ERROR_INSUFFICIENT_BUFFER */
	memset((char *)info + sizeof(int), 0, info->dwOSVersionInfoSize - sizeof(int));
	uname(&u);
	sscanf(u.release, "%d.%d.%d", &info->dwMajorVersion, &info->dwMinorVersion,
	       &info->dwBuildNumber);
	info->dwPlatformId = getenv("STUB_WIN9X") ? 1 : 2;
	return 1;
}

int CreateToolhelp32Snapshot(int dwFlags, int th32ProcessID)
{
	PROCESSENTRY32 *entries = NULL, *grown;
	int count = 0, pid;
	struct dirent *d;
	DIR *dir = opendir("/proc");

	if (!dir)
		return SetLastError(5) - 1; /* ERROR_ACCESS_DENIED; INVALID_HANDLE_VALUE */
	while ((d = readdir(dir)))
		if ((pid = atoi(d->d_name)) > 0 && (grown = realloc(entries, (count + 1) * sizeof *entries))) {
			entries = grown;
			count += read_process(pid, &entries[count]);
		}
	closedir(dir);
	return new_handle(0, entries, count) ? : -1;
}

static int next_process(int hSnapshot, PROCESSENTRY32 *lppe, int first)
{
	struct handle *h = handle_of(hSnapshot);

	if (!h || h->pid)
		return SetLastError(6); /* ERROR_INVALID_HANDLE */
	if (lppe->dwSize != sizeof *lppe)
		return SetLastError(24); /* ERROR_BAD_LENGTH */
	if (first)
		h->next = 0;
	if (h->next >= h->count)
		return SetLastError(18); /* ERROR_NO_MORE_FILES */
	*lppe = h->entries[h->next++];
	return 1;
}

int Process32First(int hSnapshot, PROCESSENTRY32 *lppe)
{
	return next_process(hSnapshot, lppe, 1);
}

int Process32Next(int hSnapshot, PROCESSENTRY32 *lppe)
{
	return next_process(hSnapshot, lppe, 0);
}

int OpenProcess(int dwDesiredAccess, int bInheritHandle, int dwProcessId)
{
	PROCESSENTRY32 e;

	if (dwProcessId <= 0 || !read_process(dwProcessId, &e))
		return SetLastError(87); /* ERROR_INVALID_PARAMETER */
	return new_handle(dwProcessId, NULL, 0);
}

int TerminateProcess(int hProcess, int uExitCode)
{
	struct handle *h = handle_of(hProcess);

	if (!h || !h->pid)
		return SetLastError(6); /* ERROR_INVALID_HANDLE */
	if (kill(h->pid, SIGKILL))
		return SetLastError(5); /* ERROR_ACCESS_DENIED */
	return 1;
}

int CloseHandle(int hObject)
{
	struct handle *h = handle_of(hObject);

	if (!h)
		return SetLastError(6); /* ERROR_INVALID_HANDLE */
	free(h->entries);
	h->used = 0;
	return 1;
}
