using System.Runtime.InteropServices;

namespace ValtaNix
{
    /// <summary>
    /// One entry of the host's native audit log, as the host's native DLL hands it out: the user id is
    /// zero-terminated text at offset 0x1D, the entry's data text at offset 0x29.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    internal struct AUDIT_REC
    {
        public int AuditKey;
        public int DateStamp;
        public int TimeStamp;
        public int AuditType;
        public int ProcedureRec;
    }

    /// <summary>
    /// The native functions the files call: the host's native DLL (database layer, audit cursor) and
    /// the C runtime.
    /// </summary>
    internal static unsafe class NativeMethods
    {
        [DllImport("Rallato32.DLL")]
        internal static extern int RALLATO_InitializeDB();

        [DllImport("Rallato32.DLL")]
        internal static extern int RALLATO_GetFirstAuditVRec(AUDIT_REC** pAuditRec, int dateStart);

        [DllImport("Rallato32.DLL")]
        internal static extern int RALLATO_GetNextAuditVRec(AUDIT_REC** pAuditRec);

        [DllImport("msvcrt.dll", EntryPoint = "_strcmpi")]
        internal static extern int strcmpi(sbyte* a, sbyte* b);
    }
}
