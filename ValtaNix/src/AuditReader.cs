/*
 * Walks a native audit list and copies the entries that pass a date, user and type filter into
 * managed AuditRec objects. ReadAuditEntries positions a native record pointer with
 * ReadFirstAuditEntry and moves it with ReadNextAudit. It sends each record to MeetsFilter and
 * each accepted one to ConvertEntry. The user filter is held as an unmanaged ANSI copy for the
 * whole walk.
 */
namespace ValtaNix
{
    using System;
    using System.Collections.Generic;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.Versioning;

    public class AuditReader
    {
        private AuditReader()
        {
        }

        /// <summary>
        /// Reads the audit entries dated sdate to edate, of the user userId (null or empty: every
        /// user) and of the given type (-1: every type).
        /// </summary>
        public static unsafe AuditRec[] ReadAuditEntries(int sdate, int edate, string userId, int type)
        {
            List<AuditRec> entries = new List<AuditRec>();
            AuditReader reader = new AuditReader();
            AUDIT_REC* pAuditRec = null;
            // A null userId becomes a zero pointer, which MeetsFilter reads as no user filter.
            IntPtr userIdAnsi = Marshal.StringToHGlobalAnsi(userId);
            try
            {
                if (ReadFirstAuditEntry(sdate, &pAuditRec))
                {
                    // The first record is tested before any ReadNextAudit call. The walk does not
                    // stop once dates pass edate; it runs until the native call returns zero and
                    // leaves the range check to MeetsFilter.
                    do
                    {
                        if (MeetsFilter(sdate, edate, (sbyte*)userIdAnsi, type, pAuditRec))
                        {
                            entries.Add(reader.ConvertEntry(pAuditRec));
                        }
                    }
                    while (ReadNextAudit(&pAuditRec));
                }
            }
            finally
            {
                Marshal.FreeHGlobal(userIdAnsi);
            }
            return entries.ToArray();
        }

        private static unsafe bool ReadFirstAuditEntry(int datestart, AUDIT_REC** pAuditRec)
        {
            return (NativeMethods.RALLATO_GetFirstAuditVRec(pAuditRec, datestart) != 0);
        }

        private static unsafe bool ReadNextAudit(AUDIT_REC** pAuditRec)
        {
            return (NativeMethods.RALLATO_GetNextAuditVRec(pAuditRec) != 0);
        }

        /// <summary>
        /// An entry passes when its date lies in [sdate, edate] inclusive, its user matches
        /// userIdAnsi and its type matches; type -1 accepts every type.
        /// </summary>
        private static unsafe bool MeetsFilter(int sdate, int edate, sbyte* userIdAnsi, int type, AUDIT_REC* pAuditRec)
        {
            // Both bounds are inclusive: with sdate 100 and edate 200, stamps 100 and 200 pass and
            // 201 fails.
            if ((pAuditRec->DateStamp >= sdate) && (pAuditRec->DateStamp <= edate))
            {
                sbyte* userIdEnd;
                // A null or empty userIdAnsi skips the user check, so every user passes.
                if (userIdAnsi != null)
                {
                    // Measures the string up to its zero byte: "AB" gives 2 and an empty string
                    // gives 0, which skips the comparison.
                    userIdEnd = userIdAnsi;
                    if (*userIdAnsi != 0)
                    {
                        do
                        {
                            userIdEnd++;
                        }
                        while (*userIdEnd != 0);
                    }
                    if ((userIdEnd - userIdAnsi) > 0)
                    {
                        // Case-insensitive match against the user text at byte 0x1d of the record,
                        // where ConvertEntry also reads UserID; a nonzero result means a mismatch.
                        if (NativeMethods.strcmpi((sbyte*)pAuditRec + 0x1d, userIdAnsi) != 0)
                        {
                            return false;
                        }
                    }
                }
                // Asking for type 5 rejects a record of type 3, while asking for -1 lets every
                // type through.
                if ((pAuditRec->AuditType != type) && (type != -1))
                {
                    return false;
                }
                return true;
            }
            return false;
        }

        private unsafe AuditRec ConvertEntry(AUDIT_REC* pAuditRec)
        {
            AuditRec rec = new AuditRec();
            // A null pointer yields zeroed numbers and null strings.
            if (pAuditRec != null)
            {
                rec.AuditId = pAuditRec->AuditKey;
                rec.Date = pAuditRec->DateStamp;
                rec.Time = pAuditRec->TimeStamp;
                rec.Type = pAuditRec->AuditType;
                rec.UserID = new string((sbyte*)pAuditRec + 0x1d);
                rec.ProcedureRec = pAuditRec->ProcedureRec;
                rec.Data = new string((sbyte*)pAuditRec + 0x29);
            }
            return rec;
        }
    }
}
