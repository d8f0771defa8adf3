/* Stand-in for Windows' setupapi.dll: SetupPromptReboot only says that Windows would now ask for a
   restart. */
#include <stdio.h>

int SetupPromptReboot(void *fileQueue, void *owner, int scanOnly) {
   puts("SetupPromptReboot: Windows would now ask to restart the computer.");
   fflush(stdout);
   return 0;
}
