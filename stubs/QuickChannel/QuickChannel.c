/* Stand-in for the Windows DLL DalbeLioQuickChannel.dll (QuickChannel: named message channels
 * between processes), which can't be had here. It is C, not Visual Basic, because DllImport binds
 * only native code; Mono loads it as libDalbeLioQuickChannel.so from beside the exe.
 * Each channel is a plain file named after it in one folder: $QUICKCHANNEL_DIR, else
 * $TMPDIR/quickchannel, else /tmp/quickchannel. A sender appends its message to the file as it is;
 * a receiver reads all that waits, in order, and GetMessages empties the file while PeekMessages
 * leaves it. Strings arrive as UTF-8; those returned are BSTRs as Mono reads and frees them.
 * The window handle and the flags are not used. */
#include <fcntl.h>
#include <iconv.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/file.h>
#include <sys/stat.h>
#include <unistd.h>

static void *start(const char *name)
{
    char dir[4096];
    const char *setting = getenv("QUICKCHANNEL_DIR"), *tmp = getenv("TMPDIR");
    if (setting && *setting)
        snprintf(dir, sizeof dir, "%s", setting);
    else
        snprintf(dir, sizeof dir, "%s/quickchannel", tmp && *tmp ? tmp : "/tmp");
    mkdir(dir, 0777);
    char *path = malloc(sizeof dir + strlen(name) + 2);
    sprintf(path, "%s/%s", dir, name);
    return path;
}

void *QC_StartReceiverW(const char *name, void *window) { return start(name); }
void *QC_StartSenderW(const char *name) { return start(name); }
int QC_ReleaseReceiver(void *channel) { free(channel); return 1; }
int QC_ReleaseSender(void *channel) { free(channel); return 1; }

int QC_SendMessageW(void *channel, const char *message, int flags)
{
    int fd = open(channel, O_WRONLY | O_CREAT | O_APPEND, 0666);
    if (fd < 0)
        return 0;
    flock(fd, LOCK_EX);
    size_t length = strlen(message);
    int written = write(fd, message, length) == (ssize_t)length;
    close(fd);
    return written;
}

/* A BSTR: malloc'd, a 4-byte byte length, then UTF-16 text; the pointer is the one after the length. */
static char *to_bstr(char *text, size_t length)
{
    size_t room = length * 2 + 2;
    char *bstr = calloc(1, 4 + room), *out = bstr + 4;
    iconv_t cd = iconv_open("UTF-16LE", "UTF-8");
    iconv(cd, &text, &length, &out, &room);
    iconv_close(cd);
    *(unsigned int *)bstr = (unsigned int)(out - bstr - 4);
    return bstr + 4;
}

static char *read_messages(const char *channel, int take)
{
    char *text = NULL;
    size_t length = 0;
    int fd = open(channel, O_RDWR);
    if (fd >= 0) {
        flock(fd, LOCK_EX);
        struct stat st;
        fstat(fd, &st);
        text = malloc(st.st_size + 1);
        length = read(fd, text, st.st_size) == st.st_size ? st.st_size : 0;
        if (take)
            ftruncate(fd, 0);
        close(fd);
    }
    char *bstr = to_bstr(text, length);
    free(text);
    return bstr;
}

char *QC_GetMessagesW(void *channel) { return read_messages(channel, 1); }
char *QC_PeekMessagesW(void *channel) { return read_messages(channel, 0); }
