/*
 * Stand-in for Windows' Kernel32.dll, which cannot be had here: only GetTempPath, the one
 * call Win32Wrapper.cs makes. Built by the core library's build into libKernel32.so, which
 * Mono finds through the dllmap in org.vallerel.bkt.core.dll.config.
 */
#include <stdlib.h>
#include <string.h>

/*
 * Writes $TMPDIR (/tmp when unset or empty) with one trailing '/' into buf and returns its
 * length. When buf cannot hold it and its terminating NUL, nothing is written and the
 * buffer length it needs is returned.
 */
int GetTempPath(int bufferLen, char *buf) {
	const char *dir = getenv("TMPDIR");
	size_t len;
	if (dir == NULL || *dir == '\0') {
		dir = "/tmp";
	}
	len = strlen(dir);
	while (len > 0 && dir[len - 1] == '/') {
		len--;
	}
	if (buf == NULL || (size_t)bufferLen < len + 2) {
		return (int)(len + 2);
	}
	memcpy(buf, dir, len);
	buf[len] = '/';
	buf[len + 1] = '\0';
	return (int)(len + 1);
}
