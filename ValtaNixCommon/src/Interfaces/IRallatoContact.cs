/*
 * Editable contact record: ContactID and ModifiedTime are read-only, the other fields are
 * settable, and Update and Delete report their outcome as bool.
 */
using System;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoContact
    {
        string ContactName { get; set; }
        string CompanyName { get; set; }
        int ContactID { get;}
        int ContactCategoryID { get;set;}
        string Addresses { get; set; }
        string Phones { get; set; }
        string Email { get;set;}
        string Url { get; set; }
        DateTime ModifiedTime { get;}
        bool IsStale { get; }
        bool Update();
        bool Delete();
    }
}
