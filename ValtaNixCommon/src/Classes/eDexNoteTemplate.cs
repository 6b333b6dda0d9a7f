using System;
using Rallato.Persist.Core;
using Rallato.PORep.eDex;
using ValtaNix.Common.Interfaces;
using Rallato.Common.APICore;

namespace ValtaNix.Common.Classes
{
    /// <summary>
    /// Editable wrapper over a note template. Renames and text edits take effect only through
    /// Update.
    /// </summary>
    class eDexNoteTemplate : IRallatoNoteTemplate
    {
        private eDexNoteTemplateRecord _rec;

        public eDexNoteTemplate(eDexNoteTemplateRecord rec)
        {
            _rec = rec; 
        }

        /// <summary>
        /// The unique ID for this template
        /// </summary>
        public int TemplateID
        {
            get
            {
                return _rec.Templateid;
            }
        }

        /// <summary>
        /// The name for this template.
        /// </summary>
        public string TemplateName
        {
            get
            {
                return _rec.Templatename;
            }
            set
            {
                _rec.Templatename = value;
            }
        }

        /// <summary>
        /// The note contained with this template.
        /// </summary>
        public string TemplateText
        {
            get
            {
                // The template text lives in the record's Notetext field.
                return _rec.Notetext;
            }
            set
            {
                _rec.Notetext = value;
            }
        }

        /// <summary>
        /// Modified time for this template.
        /// </summary>
        public DateTime ModifiedTime
        {
            get
            {
                return _rec.AutoModifiedTime;
            }
        }

        /// <summary>
        /// True if the template has been modified since it was loaded.
        /// </summary>
        public bool IsStale { get { return _rec.DataIsStale(null); } }

        /// <summary>
        /// Save or change this NoteTemplate
        /// </summary>
        /// <returns></returns>
        public bool Update()
        {
            // A TemplateID of 0 means the template has not been stored yet, so Save inserts it.
            // Otherwise the existing row is updated.
            if (TemplateID == 0)
            {
                return _rec.Save(null);
            }
            else
            {
                return _rec.Update(null);
            }
        }

        /// <summary>
        /// Delete this NoteTemplate
        /// </summary>
        /// <returns></returns>
        public bool Delete()
        {
            return _rec.Delete();
        }
    }
}
