/*
 * Read-only lab record with contact details, returned by IRallatoDataProvider.GetLabByID, for
 * which LabID is the int key.
 */
namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoLab
    {
        int LabID { get;}

        string Name { get;}

        string Address_Line1 { get;}

        string Address_Line2 { get;}

        string City { get;}

        string State { get;}

        string Zip { get;}

        string Phone { get;}

        string PhoneExt { get;}

        string Contact { get;}

        string Email { get; }

        string Fax { get; }
    }
}
