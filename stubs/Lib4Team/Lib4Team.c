/*
 * Stand-in for Lib4Team.dll, the native licence library that 001 (CLib4Team, CLib4TeamEx) calls.
 * The real library and its licence server cannot be had here, so this stand-in always refuses:
 * the product is never activated, there is no licence, no trial or free days are left, there is
 * no install ID, install date or activation URL, and no dialog or web page is shown. Each refusal
 * comes back as one of the return codes below. Only the log exports do real work: they write the
 * library's log file and pack logs into one gzip file.
 * Built by 001's project with gcc as libLib4Team.so, which Mono loads for "Lib4Team.dll".
 */
#include <dirent.h>
#include <fnmatch.h>
#include <stdio.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>
#include <zlib.h>

#define L4T_OK 0
#define L4T_E_NOT_ACTIVATED (-1) /* activation, licence and install data refused */
#define L4T_E_NOT_SHOWN (-2)     /* dialogs, menus and web pages are not shown */
#define L4T_E_NO_LOG (-3)        /* no log created, or nothing to write or pack */
#define L4T_MODE_NOT_ACTIVATED 0 /* the only working mode this stand-in reports */

static char log_path[1024];
static int log_level;

int Lib4TeamActivate(void *h) { return L4T_E_NOT_ACTIVATED; }
int Lib4TeamAutoActivate(void *h, const char *code) { return L4T_E_NOT_ACTIVATED; }
int Lib4TeamActivateWithRSP(void *h, const char *response) { return L4T_E_NOT_ACTIVATED; }
int Lib4TeamDeactivate(int h, int mode) { return L4T_E_NOT_ACTIVATED; }
int Lib4TeamInitNET(void *params) { return L4T_E_NOT_ACTIVATED; }
int Lib4TeamInitNET2(void *h, void *params) { return L4T_E_NOT_ACTIVATED; }
int Lib4TeamInitComplete(void *h) { return L4T_E_NOT_ACTIVATED; }
int Lib4TeamRetrieveLicense(const char *order, const char *product, void *lic, void *h) { return L4T_E_NOT_ACTIVATED; }
int Lib4TeamGetX(void *h, unsigned char *value, unsigned char idx) { return L4T_E_NOT_ACTIVATED; }
int Lib4TeamSetX(void *h, unsigned char value, unsigned char idx) { return L4T_E_NOT_ACTIVATED; }
int Lib4TeamSetLanguage(void *h) { return L4T_E_NOT_ACTIVATED; }
int LibToolsGetOLCurrentUser(void *app, int bOLApp, char *name, int cchName, char *email, int cchEmail) { return L4T_E_NOT_ACTIVATED; }

int Lib4TeamRestNET(void) { return 0; }
int Lib4TeamRestNET2(void *h) { return 0; }
int Lib4TeamRestFree(void) { return 0; }
int Lib4TeamRestFree2(void *h) { return 0; }
int Lib4TeamGetWorkingMode(void) { return L4T_MODE_NOT_ACTIVATED; }
int Lib4TeamGetWorkingMode2(void *h) { return L4T_MODE_NOT_ACTIVATED; }

int Lib4TeamGetInstallID(void *h, char *id, int length) { return L4T_E_NOT_ACTIVATED; }
int Lib4TeamGetInstallDate(int h, double *date) { return L4T_E_NOT_ACTIVATED; }
int Lib4TeamGetActivationURL(void *h, const char *order, char *url, int length)
{
    if (url && length > 0) url[0] = 0;
    return L4T_E_NOT_ACTIVATED;
}

int Lib4TeamShowAbout(void *h) { return L4T_E_NOT_SHOWN; }
int Lib4TeamAddAboutMenu(void *h, void *explorer) { return L4T_E_NOT_SHOWN; }
int Lib4TeamShowWelcomeScreen(void *h, int ignoreDontShow, int enableAbout) { return L4T_E_NOT_SHOWN; }
int Lib4TeamShowTrialOver(void *h) { return L4T_E_NOT_SHOWN; }
int Lib4TeamShowLimits(void *h, int owner, const char *caption, const char *body) { return L4T_E_NOT_SHOWN; }
int Lib4TeamShowCustomHTML(void *h) { return L4T_E_NOT_SHOWN; }
int Lib4TeamShowContextHelp(void *h, const char *context) { return L4T_E_NOT_SHOWN; }
int Lib4TeamBuyOnline(void *h) { return L4T_E_NOT_SHOWN; }
int Lib4TeamSupport(void *h) { return L4T_E_NOT_SHOWN; }
int Lib4TeamCheckForUpdates(void *h) { return L4T_E_NOT_SHOWN; }
int Lib4TeamReportProblem(void *h) { return L4T_E_NOT_SHOWN; }
int Lib4TeamVBReportProblem(void *h) { return L4T_E_NOT_SHOWN; }

/* Opens the log file, appending, and writes a header line; eLogLevel 0 (none) to 3 (full). */
int Lib4TeamCreateLog(void *h, int bErr, const char *file, const char *component, const char *version, int level)
{
    if (!file || !*file || strlen(file) >= sizeof(log_path)) return L4T_E_NO_LOG;
    FILE *f = fopen(file, "a");
    if (!f) return L4T_E_NO_LOG;
    time_t now = time(NULL);
    char stamp[32];
    strftime(stamp, sizeof(stamp), "%Y-%m-%d %H:%M:%S", localtime(&now));
    fprintf(f, "%s %s %s log started (%s, level %d)\n", stamp, component ? component : "", version ? version : "",
            bErr ? "errors" : "messages", level);
    fclose(f);
    strcpy(log_path, file);
    log_level = level;
    return L4T_OK;
}

/* A message is written when a log exists and its level is not above the log's level. */
int Lib4TeamLogMsgEx(void *h, const char *text, int errNo, const char *point, int type, int level, int index)
{
    static const char *types[] = {"?", "INFO", "WARN", "ERROR"};
    if (!log_path[0] || level < 1 || level > log_level) return L4T_E_NO_LOG;
    FILE *f = fopen(log_path, "a");
    if (!f) return L4T_E_NO_LOG;
    fprintf(f, "%s #%d [%d] %s: %s\n", types[type >= 1 && type <= 3 ? type : 0], index, errNo, point ? point : "", text ? text : "");
    fclose(f);
    return L4T_OK;
}

int Lib4TeamLogMsg(void *h, const char *text, int errNo, const char *point, int type, int level)
{
    return Lib4TeamLogMsgEx(h, text, errNo, point, type, level, 0);
}

static int pack_file(gzFile gz, const char *path)
{
    FILE *f = fopen(path, "rb");
    if (!f) return 0;
    char buf[8192];
    size_t n;
    gzprintf(gz, "==> %s <==\n", path);
    while ((n = fread(buf, 1, sizeof(buf), f)) > 0) gzwrite(gz, buf, (unsigned)n);
    fclose(f);
    return 1;
}

static int same_file(const char *path, const struct stat *other)
{
    struct stat st;
    return stat(path, &st) == 0 && st.st_dev == other->st_dev && st.st_ino == other->st_ino;
}

/* Packs the log (unless skipped) and every file matching a mask into "<log>.gz", or
 * "<first dir>/logs.gz" when there is no log, and returns that path. The pack is written beside
 * it first and only replaces an earlier pack when something was packed; neither file is packed
 * into itself, however its folder is written. */
int LibToolsCompressLogs(void *h, int skipMain, int cOther, const char **dirs, const char **masks, char *out, int cchOut)
{
    char target[1200];
    if (log_path[0]) snprintf(target, sizeof(target), "%s.gz", log_path);
    else if (cOther > 0 && dirs && dirs[0]) snprintf(target, sizeof(target), "%s/logs.gz", dirs[0]);
    else return L4T_E_NO_LOG;
    char part[1210];
    snprintf(part, sizeof(part), "%s.part", target);
    gzFile gz = gzopen(part, "wb");
    if (!gz) return L4T_E_NO_LOG;
    struct stat self, old;
    int hasOld = stat(target, &old) == 0;
    stat(part, &self);
    int packed = 0;
    if (!skipMain && log_path[0]) packed += pack_file(gz, log_path);
    for (int i = 0; i < cOther; i++) {
        DIR *d = dirs[i] ? opendir(dirs[i]) : NULL;
        if (!d) continue;
        struct dirent *e;
        while ((e = readdir(d)) != NULL) {
            char path[2048];
            if (e->d_type != DT_REG) continue;
            if (fnmatch(masks[i] ? masks[i] : "*", e->d_name, 0) != 0) continue;
            snprintf(path, sizeof(path), "%s/%s", dirs[i], e->d_name);
            if (!same_file(path, &self) && !(hasOld && same_file(path, &old))) packed += pack_file(gz, path);
        }
        closedir(d);
    }
    gzclose(gz);
    if (!packed || rename(part, target) != 0) { remove(part); return L4T_E_NO_LOG; }
    if (out && cchOut > 0) snprintf(out, cchOut, "%s", target);
    return L4T_OK;
}
