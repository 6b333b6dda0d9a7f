/*
 * Read-only provider record, returned by IRallatoDataProvider.GetProviderByID with a string key,
 * and also reached from IRallatoPatient's primary and secondary provider members.
 */
using System;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoProvider
    {
        string ID { get;}

        string FirstName { get;}

        string LastName { get;}

        string MI { get; }

        string Phone { get;}

        string PhoneExt { get; }

        string TaxID { get;}

        string NationalProviderID { get;}

        string Address_Line1 { get;}

        string Address_Line2 { get;}

        string City { get;}

        string State { get; }

        string Zip_code { get; }

        /// <summary>
        /// Identifier numbers such as State_id, Medicaid_id and NationalProviderID are strings, so
        /// leading zeros survive.
        /// </summary>
        string State_id { get; }

        string Medicaid_id { get; }

        string Drug_id { get; }

        string Bluecross_id { get; }

        string Prov_num { get; }

        string Other_id { get; }

        Boolean IsSecondaryProvider { get; }

        Boolean IsBlueShield { get; }

        Boolean IsNonPerson { get;}

        Boolean Inactive { get;}

        /// <summary>
        /// Specialty_id is an int, the same type as IRallatoDef_Specialty.ID.
        /// </summary>
        int Specialty_id { get; }
    }
}
