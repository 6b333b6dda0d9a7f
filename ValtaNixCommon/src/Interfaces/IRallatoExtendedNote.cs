/*
 * Editable note attached by AttachedToID and AttachToType. NoteID and ModifiedTime are read-only,
 * and Update and Delete report their outcome as bool.
 */
using System;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoExtendedNote
    {
        int NoteID { get; }

        int AttachedToID { get;set;}

        int AttachToType { get;set;}

        string NoteText { get;set;}

        bool IsStale { get;}

        DateTime ModifiedTime { get;}

        bool Update();

        bool Delete();
    }
}
