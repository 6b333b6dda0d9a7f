/*
 * Serializable holder for one audit entry, filled field by field by AuditReader.ConvertEntry.
 */
using System;

namespace ValtaNix
{
    [Serializable]
    public class AuditRec
    {
        public Int32 AuditId;
        public Int32 Date;
        public Int32 Time;
        public Int32 Type;
        public String UserID;
        public Int32 ProcedureRec;
        public String Data;

    }

}
