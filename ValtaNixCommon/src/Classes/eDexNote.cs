using System;
using ValtaNix.Common.Interfaces;
using Rallato.PORep.eDex;
using Rallato.Persist.Core;

namespace ValtaNix.Common.Classes
{
    /// <summary>
    /// Editable wrapper over an extended note. Edits stay on the record until Update is called.
    /// </summary>
    class eDexNote : IRallatoExtendedNote
    {
        private eDexNoteRecord _rec;

        public eDexNote(eDexNoteRecord rec)
        {
            _rec = rec;
        }

        /// <summary>
        /// The ID of this note.
        /// </summary>
        public int NoteID
        {
            get { return _rec.Additionalnoteid; }
        }

        /// <summary>
        /// The PatientID associated with this note.
        /// Can be 0 if this is not a patient note.
        /// </summary>
        public int AttachedToID
        {
            get
            {
                // This ID is read together with AttachToType, which says what kind of record it
                // refers to. A value of 0 means there is no patient link.
                return _rec.Attachedtoid;

            }
            set
            {
                _rec.Attachedtoid = value;
            }
        }

        /// <summary>
        /// The type that this note is attached to
        /// 0 - Patient
        /// 2 - Guarantor/Payor
        /// 1 - Contact
        /// </summary>
        public int AttachToType
        {
            get
            {
                return _rec.Attachtotype;
            }
            set
            {
                // Any int is written. The type codes listed above are not checked here.
                _rec.Attachtotype = value;
            }
        }

        /// <summary>
        /// The text contained in this note.
        /// </summary>
        public string NoteText
        {
            get { return _rec.Notetext; }
            set
            {
                _rec.Notetext = value;
            }
        }

        /// <summary>
        /// True if this note has been modified since it has been loaded.
        /// </summary>
        public bool IsStale { get { return _rec.DataIsStale(null); } }

        /// <summary>
        /// Modified time for this note.
        /// </summary>
        public DateTime ModifiedTime { get { return _rec.AutoModifiedTime; } }

        /// <summary>
        /// Save or change this Note.
        /// </summary>
        /// <returns></returns>
        public bool Update()
        {
            // A NoteID of 0 means the note has not been stored yet, so Save inserts it. Any other
            // ID is updated in place.
            if (NoteID == 0)
            {
                return _rec.Save(null);
            }
            else
            {
                return _rec.Update(null);
            }
        }

        /// <summary>
        /// Delete this Note
        /// </summary>
        /// <returns></returns>
        public bool Delete()
        {
            // The result of the record's Delete is returned as is.
            return _rec.Delete();
        }
    }
}
