/*
 * Editable note template: name and text are settable, TemplateID and ModifiedTime are read-only,
 * and Update and Delete return bool.
 */
using System;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoNoteTemplate
    {
        int TemplateID { get; }
        string TemplateName { get;set;}
        string TemplateText { get;set;}
        DateTime ModifiedTime { get;}
        bool IsStale { get;}

        bool Update();
        bool Delete();
    }
}
