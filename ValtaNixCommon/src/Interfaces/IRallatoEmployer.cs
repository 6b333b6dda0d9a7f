/*
 * Read-only employer record, returned by IRallatoDataProvider.GetEmployerByID and
 * IRallatoPatient.EmployedBy.
 */
namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoEmployer
    {
        int ID { get;}
        string Name { get;}
        string Address_Line1 { get;}
        string Address_Line2 { get;}
        string City { get;}
        string State { get;}
        string Zip { get;}
        string Phone { get;}
    }
}
