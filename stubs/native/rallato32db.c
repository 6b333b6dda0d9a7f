/* Stand-in for the database part of the host's native Rallato32.DLL: RALLATO_InitializeDB and the audit-log
   cursor RALLATO_GetFirstAuditVRec / RALLATO_GetNextAuditVRec. Built together with rallato32.c (INF settings)
   into libRallato32Db.so, which ValtaNix.dll.config maps Rallato32.DLL to. The database lies in the folder the
   INF names as [Paths] DbCommon; its audit log is the text file AUDIT.TXT there, one entry a line:
   key|date|time|type|user|procedure|data (numbers as the host stores them, e.g. date 20261215, time 930). */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

int RALLATO_GetCurrentDbCommonPath(char *buf, int size);

#pragma pack(push, 1)
typedef struct {
    int AuditKey, DateStamp, TimeStamp, AuditType, ProcedureRec;
    char Unused[9];   /* up to the user id at 0x1D */
    char UserId[12];  /* at 0x1D */
    char Data[256];   /* at 0x29 */
} AUDIT_REC;
#pragma pack(pop)

static FILE *audit;
static AUDIT_REC rec;

static int db_path(char *buf, int size)
{
    struct stat st;
    return RALLATO_GetCurrentDbCommonPath(buf, size) > 0 && !stat(buf, &st) && S_ISDIR(st.st_mode);
}

/* Nonzero when the INF names an existing database folder. */
int RALLATO_InitializeDB(void)
{
    char dir[4096];
    return db_path(dir, sizeof dir);
}

/* Reads the next well-formed entry into rec; 0 at the end of the log. */
static int next_entry(AUDIT_REC **p)
{
    char line[1024], user[64];
    int n;
    while (audit && fgets(line, sizeof line, audit)) {
        line[strcspn(line, "\r\n")] = 0;
        memset(&rec, 0, sizeof rec);
        n = 0;
        if (sscanf(line, "%d|%d|%d|%d|%63[^|]|%d|%n", &rec.AuditKey, &rec.DateStamp, &rec.TimeStamp, &rec.AuditType, user,
                   &rec.ProcedureRec, &n) == 6 && n > 0) {
            snprintf(rec.UserId, sizeof rec.UserId, "%s", user);
            snprintf(rec.Data, sizeof rec.Data, "%s", line + n);
            *p = &rec;
            return 1;
        }
    }
    *p = NULL;
    return 0;
}

/* Opens the audit log at its first entry dated dateStart or later. */
int RALLATO_GetFirstAuditVRec(AUDIT_REC **p, int dateStart)
{
    char path[4200];
    if (audit)
        fclose(audit);
    audit = NULL;
    if (db_path(path, 4096)) {
        strcat(path, "/AUDIT.TXT");
        audit = fopen(path, "r");
    }
    while (next_entry(p))
        if (rec.DateStamp >= dateStart)
            return 1;
    return 0;
}

int RALLATO_GetNextAuditVRec(AUDIT_REC **p)
{
    return next_entry(p);
}
