using System;
using ValtaNix.Common.Interfaces;
using Rallato.PORep.ViewBasedClasses;

namespace ValtaNix.Common.Classes
{
    /// <summary>
    /// Class used to access the appointment notes.
    /// </summary>
    class Note_Appointment : IRallatoNote
    {
        private vNoteRec_Appt _note;

        public Note_Appointment(vNoteRec_Appt rec)
        {
            _note = rec;
            // A null record is swapped for a new vNoteRec_Appt built with 0. This lets the getters
            // and the NoteText setter run without a null reference. This class never saves the
            // swapped-in record.
            if (_note == null) _note = new vNoteRec_Appt(0);
        }

        /// <summary>
        /// The type of the note:
        /// 0 - Note
        /// 1 - Lab
        /// 2 - Medical
        /// </summary>
        public int NoteType { get { return _note.NoteType; } }
        /// <summary>
        /// The text of the note.
        /// </summary>
        public string NoteText { get { return _note.Notetext; } set { _note.Notetext = value; } }
        /// <summary>
        /// The last modfied stamp of the note.
        /// </summary>
        public DateTime Modified { get { return _note.Lastmodified; } }
    }
}
