/* Stand-in for a serial port's modem lines, the one native piece: preloaded into the hub
 * (stubs/hub), it lets Mono set DTR and RTS on the pty that stands in for the USB serial dongle.
 * A pty has no modem lines, so where the real ioctl fails with ENOTTY for TIOCMGET, TIOCMSET,
 * TIOCMBIS or TIOCMBIC, it reports success (and no lines set). */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <sys/ioctl.h>

int ioctl(int fd, unsigned long request, ...)
{
	static int (*real)(int, unsigned long, ...);
	va_list ap;
	void *arg;
	int r;

	va_start(ap, request);
	arg = va_arg(ap, void *);
	va_end(ap);
	if (!real)
		real = (int (*)(int, unsigned long, ...))dlsym(RTLD_NEXT, "ioctl");
	r = real(fd, request, arg);
	if (r == -1 && errno == ENOTTY && (request == TIOCMGET || request == TIOCMSET || request == TIOCMBIS || request == TIOCMBIC)) {
		if (request == TIOCMGET)
			*(int *)arg = 0;
		return 0;
	}
	return r;
}
