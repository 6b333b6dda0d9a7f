/*
 * Note with a read-only type and timestamp and settable text, returned by
 * IRallatoDataProvider.GetAppointmentNoteByID.
 */
using System;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoNote
    {
        int NoteType { get;}
        string NoteText { get;set;}
        DateTime Modified { get;}
    }
}
