/*
 * Read-only referral record, returned by IRallatoDataProvider.GetReferralByID. It has contact
 * details, email settings, and a specialty given both as SpecialtyID and as SpecialtyText.
 */
namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoReferral
    {
        string FirstName { get;}
        string LastName { get;}
        string MI { get;}
        string Email { get;}
        string Email2 { get;}
        string Contact { get;}
        bool IsNonPerson { get;}
        string Salutation { get;}
        string Title { get;}
        bool SendEmail { get;}
        bool UseEmail { get;}
        int SpecialtyID { get;}
        /// <summary>
        /// ReferralID is an int, the same type the referral getter and the referred-by and
        /// referred-to patient list getters take.
        /// </summary>
        int ReferralID { get;}
        Rallato.Common.Referral.EReferralType ReferralType { get;}
        string Note { get;}
        string Address_Line1 { get;}
        string Address_line2 { get;}
        string City { get;}
        string State { get;}
        string Zip { get;}
        string Phone { get;}
        string Phone_ext { get;}
        string OtherPhone { get;}
        string Fax { get;}
        string SpecialtyText { get;}
    }
}
