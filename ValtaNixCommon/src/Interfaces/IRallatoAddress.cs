/*
 * Declares a read-only address contract of an integer id, a byte count and eight strings covering
 * street lines, city, state, zip, country, phone and extension. Every member is a getter, so
 * nothing is set through it.
 */
namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoAddress
    {
        int address_addrid
        {
            get;
        }

        string address_street1
        {
            get;
        }

        string address_city
        {
            get;
        }

        string address_country
        {
            get;
        }

        string address_phoneext
        {
            get;
        }

        byte address_ptrcount
        {
            get;
        }

        string address_state
        {
            get;
        }

        string address_zipcode
        {
            get;
        }

        string address_phone
        {
            get;
        }

        string address_street2
        {
            get;
        }
    }
}
