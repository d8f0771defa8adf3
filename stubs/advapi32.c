/* Stand-in for Windows' advapi32.dll: the registry functions that m_Reestr declares, for running the
   program under Mono on Linux, which passes their strings as UTF-8.
   The registry is the text file named by WINDOWS_REGISTRY, a line a value, its fields split by tabs:
   view (64 or 32), key path under HKEY_LOCAL_MACHINE, value name, type (1 REG_SZ, 4 REG_DWORD), data.
   A key is there while it holds a value; key paths and value names compare without case. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define HKEY_LOCAL_MACHINE ((void *)(intptr_t)(int32_t)0x80000002)
enum { ERROR_FILE_NOT_FOUND = 2, ERROR_ACCESS_DENIED = 5, ERROR_MORE_DATA = 234, ERROR_NO_MORE_ITEMS = 259 };

typedef struct { int view; char path[1024]; } Key;
typedef struct { char buffer[1024], *view, *path, *name, *type, *data; } Value;

static char lines[1024][1024];
static int count;  /* the file's lines as RegOpenKeyEx last read them */

static const char *registry(void) {
   const char *file = getenv("WINDOWS_REGISTRY");
   return file ? file : "";
}

static void load(void) {
   FILE *f = fopen(registry(), "r");
   for (count = 0; f && count < 1024 && fgets(lines[count], sizeof lines[0], f); count++)
      lines[count][strcspn(lines[count], "\r\n")] = 0;
   if (f) fclose(f);
}

/* Splits line i into v's fields; true when it is a value of key k. */
static int value_of(int i, const Key *k, Value *v) {
   char *p = strcpy(v->buffer, lines[i]);
   v->view = strsep(&p, "\t"), v->path = strsep(&p, "\t"), v->name = strsep(&p, "\t"), v->type = strsep(&p, "\t"), v->data = strsep(&p, "");
   return v->data && atoi(v->view) == k->view && !strcasecmp(v->path, k->path);
}

/* KEY_WOW64_64KEY (0x100) picks view 64, KEY_WOW64_32KEY (0x200) view 32, neither this process's own. */
int RegOpenKeyEx(void *hKey, const char *subKey, unsigned options, unsigned samDesired, void **result) {
   Key k = { samDesired & 0x100 ? 64 : samDesired & 0x200 ? 32 : (int)sizeof(void *) * 8 };
   Value v;
   snprintf(k.path, sizeof k.path, "%s", subKey);
   load();
   for (int i = 0; hKey == HKEY_LOCAL_MACHINE && i < count; i++)
      if (value_of(i, &k, &v)) {
         *result = memcpy(malloc(sizeof k), &k, sizeof k);
         return 0;
      }
   return ERROR_FILE_NOT_FOUND;
}

/* Gives back value number index of the key: its name, the name's length, its type, and its data
   (a REG_DWORD as 4 bytes) where data has room for it, or else only the data's size in bytes. */
int RegEnumValue(Key *k, unsigned index, char *name, unsigned *nameLength, void *reserved, unsigned *type,
                 unsigned char *data, unsigned *dataSize) {
   Value v;
   for (int i = 0; i < count; i++) {
      if (!value_of(i, k, &v) || index--) continue;
      size_t length = strlen(v.name);
      if (length >= *nameLength) return ERROR_MORE_DATA;
      memcpy(name, v.name, length + 1), *nameLength = length;
      unsigned valueType = atoi(v.type), number = strtoul(v.data, NULL, 0);
      int dword = valueType == 4;
      unsigned size = dword ? 4 : strlen(v.data) + 1;
      if (type) *type = valueType;
      if (!dataSize) return 0;
      if (data && *dataSize < size) return *dataSize = size, ERROR_MORE_DATA;
      if (data) memcpy(data, dword ? (void *)&number : v.data, size);
      *dataSize = size;
      return 0;
   }
   return ERROR_NO_MORE_ITEMS;
}

/* Adds the value to the key, or replaces it, with size bytes of data read as a string. */
int RegSetValueEx(Key *k, const char *name, unsigned reserved, unsigned type, const char *data, unsigned size) {
   Value v;
   int written = 0;
   FILE *f = fopen(registry(), "w");
   if (!f) return ERROR_ACCESS_DENIED;
   for (int i = 0; i <= count; i++)
      if (i < count && !(value_of(i, k, &v) && !strcasecmp(v.name, name)))
         fprintf(f, "%s\n", lines[i]);
      else if (!written++)
         fprintf(f, "%d\t%s\t%s\t%u\t%.*s\n", k->view, k->path, name, type, (int)strnlen(data, size), data);
   fclose(f);
   return 0;
}

int RegCloseKey(Key *k) {
   if ((void *)k != HKEY_LOCAL_MACHINE) free(k);
   return 0;
}
