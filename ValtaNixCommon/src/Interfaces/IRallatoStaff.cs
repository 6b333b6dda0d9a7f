/*
 * Read-only staff record, returned by IRallatoDataProvider.GetStaffByID with a string key. It
 * shares the provider's name, phone and address members but has no tax, provider or specialty ids.
 */
using System;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoStaff
    {
        string ID { get;}
        string Suffix { get;}

        string FirstName { get;}

        string LastName { get;}

        string MI { get;}

        string Phone { get;}

        string PhoneExt { get;}

        string Address_Line1 { get;}

        string Address_Line2 { get; }

        string City { get;}

        string State { get; }

        string Zip_code { get;}

        Boolean IsNonPerson { get;}

        Boolean Inactive { get;}
    }
}
