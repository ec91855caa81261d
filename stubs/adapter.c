/* Stand-in for the USB-serial adapter's driver, loaded with LD_PRELOAD into mono OnBoard.exe so
 * that SerialPort.Open works on the DevUnit42 stand-in's pseudo-terminal. A pty answers ENOTTY to
 * the serial ioctls (custom baud 1,846,153, DTR and RTS) and drops even parity, which makes
 * glibc's tcsetattr fail with EINVAL. Where the real call fails that way, this answers as the
 * adapter would. Built by start.sh and .ci/run: gcc -shared -fPIC -o adapter.so adapter.c -ldl */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <errno.h>
#include <stdarg.h>
#include <string.h>
#include <termios.h>
#include <sys/ioctl.h>
#include <linux/serial.h>

static int modem_lines;

int ioctl(int fd, unsigned long request, ...)
{
	static int (*real_ioctl)(int, unsigned long, void *);
	va_list ap;
	void *arg;
	int r;

	va_start(ap, request);
	arg = va_arg(ap, void *);
	va_end(ap);
	if (!real_ioctl)
		real_ioctl = (int (*)(int, unsigned long, void *))dlsym(RTLD_NEXT, "ioctl");
	r = real_ioctl(fd, request, arg);
	if (r != -1 || errno != ENOTTY)
		return r;
	switch (request) {
	case TIOCGSERIAL:
		memset(arg, 0, sizeof(struct serial_struct));
		return 0;
	case TIOCSSERIAL:
		return 0;
	case TIOCMGET:
		*(int *)arg = modem_lines;
		return 0;
	case TIOCMSET:
		modem_lines = *(int *)arg;
		return 0;
	case TIOCMBIS:
		modem_lines |= *(int *)arg;
		return 0;
	case TIOCMBIC:
		modem_lines &= ~*(int *)arg;
		return 0;
	}
	return r;
}

int tcsetattr(int fd, int actions, const struct termios *t)
{
	static int (*real_tcsetattr)(int, int, const struct termios *);
	struct termios no_parity;
	int r;

	if (!real_tcsetattr)
		real_tcsetattr = (int (*)(int, int, const struct termios *))dlsym(RTLD_NEXT, "tcsetattr");
	r = real_tcsetattr(fd, actions, t);
	if (r != -1 || errno != EINVAL || !(t->c_cflag & (PARENB | PARODD)))
		return r;
	no_parity = *t;
	no_parity.c_cflag &= ~(PARENB | PARODD);
	return real_tcsetattr(fd, actions, &no_parity);
}
