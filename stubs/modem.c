/* Stand-in for the modem lines that a pseudo-terminal lacks, preloaded (LD_PRELOAD) by stubs/start so
   that Mono's SerialPort opens a pty. Every ioctl is passed on; where TIOCMGET or TIOCMSET fail, it
   answers as if they had succeeded, TIOCMGET reporting no line set. Not Visual Basic: only native
   code can stand in here. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
	static int (*next)(int, unsigned long, void *);
	va_list args;
	va_start(args, request);
	void *arg = va_arg(args, void *);
	va_end(args);
	if (!next)
		next = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
	int result = next(fd, request, arg);
	if (result < 0 && (request == TIOCMGET || request == TIOCMSET)) {
		if (request == TIOCMGET)
			*(int *)arg = 0;
		result = 0;
	}
	return result;
}
