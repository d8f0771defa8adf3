/* Stand-in for the Windows version: loaded with LD_PRELOAD, it puts the version that WINDOWS_VERSION
   names (e.g. 10.0.19045) into uname's release, where Mono reads Environment.OSVersion from.
   With WINDOWS_VERSION unset it changes nothing. */
#include <stdio.h>
#include <stdlib.h>
#include <sys/syscall.h>
#include <sys/utsname.h>
#include <unistd.h>

int uname(struct utsname *buf) {
   const char *version = getenv("WINDOWS_VERSION");
   int result = syscall(SYS_uname, buf);
   if (result == 0 && version) snprintf(buf->release, sizeof buf->release, "%s", version);
   return result;
}
