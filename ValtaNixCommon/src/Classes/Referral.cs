using System;
using ValtaNix.Common.Interfaces;
using Rallato.PORep.ViewBasedClasses;
using Rallato.Persist.Core;
using Rallato.Common.APICore;
using Rallato.Common.Referral;

namespace ValtaNix.Common.Classes
{
    class Referral : IRallatoReferral
    {
        /// <summary>
        /// The referral row behind every property. Only the constructor that takes a v_Referral
        /// assigns it.
        /// </summary>
        private v_Referral _referral;

        /// <summary>
        /// First name of the referral.
        /// </summary>
        public string FirstName { get { return _referral.First_name; } }
        /// <summary>
        /// Last name of the referral, or company name.
        /// </summary>
        public string LastName { get { return _referral.Last_name; } }
       /// <summary>
       /// Middle Initial of the referral.
       /// </summary>
        public string MI { get { return _referral.Mi; } }
        /// <summary>
        /// Email address of the referral.
        /// </summary>
        public string Email { get { return _referral.Email_address1; } }
        /// <summary>
        /// Alternate Email address of the referral.
        /// </summary>
        public string Email2 { get { return _referral.Email_address2; } }
        /// <summary>
        /// Contact name if this is a company referral type.
        /// </summary>
        public string Contact { get { return _referral.Contact_id; } }
        /// <summary>
        /// True, if this referral is a non-person.
        /// </summary>
        public bool IsNonPerson { get { return _referral.Non_person_flag; } }
        /// <summary>
        /// The salutation of the referral.
        /// </summary>
        public string Salutation { get { return _referral.Salutation; } }
        /// <summary>
        /// The referral's title.
        /// </summary>
        public string Title { get { return _referral.Title; } }
        /// <summary>
        /// True if email should be sent to this referral.
        /// </summary>
        public bool SendEmail { get { return _referral.Send_email; } }
        /// <summary>
        /// True if email should be used to contact this referral.
        /// </summary>
        public bool UseEmail { get { return _referral.Use_email; } }
        /// <summary>
        /// The ID of the referral's specialty purpose.
        /// </summary>
        public int SpecialtyID { get { return _referral.Specialty_id; } }
        /// <summary>
        /// Details about the referral's specialty.
        /// </summary>
        public string SpecialtyText { 
            get {
                // The description is loaded lazily, on the first read only. After that the cached
                // text is returned, so a later change to the stored specialty description is not
                // picked up. A SpecialtyID of 0 or less skips the lookup, and null is returned.
                if (_specialtyText == null && SpecialtyID > 0)
                {
                    Manager m = new Manager();
                    // Each first read opens its own connection.
                    using (Connection connection = m.CreateConnection())
                    {
                        v_DEF_Specialty newSpec = (v_DEF_Specialty)connection.GetEntity<v_DEF_Specialty>(SpecialtyID);
                        // Trim strips any padding around the stored description before it is cached.
                        _specialtyText = newSpec.Description.Trim();
                    }
                }
                return _specialtyText;
            }
        }
        private string _specialtyText;
        /// <summary>
        /// The unique ID of this referral instance.
        /// </summary>
        public int ReferralID { get { return _referral.Ref_id; } }
        /// <summary>
        /// The type of the referral instance:
        /// 0 - Patient
        /// 1 - Contact
        /// </summary>
        public EReferralType ReferralType { get { return (EReferralType)_referral.Ref_type; } }
        /// <summary>
        /// The note attached to this referral instance.
        /// </summary>
        public string Note { get { return _referral.Note; } }
        /// <summary>
        /// The address of the referral, if provided, line 1.
        /// </summary>
        public string Address_Line1 { get { return _referral.Address_line1; } }
        /// <summary>
        /// The address of the referral, if provided, line 2.
        /// </summary>
        public string Address_line2 { get { return _referral.Address_line2; } }
        /// <summary>
        /// The city of the referral's address.
        /// </summary>
        public string City { get { return _referral.City; } }
        /// <summary>
        /// The state of the referral's address.
        /// </summary>
        public string State { get { return _referral.State; } }
        /// <summary>
        /// The zip code of the referral's address.
        /// </summary>
        public string Zip { get { return _referral.Zip; } }
        /// <summary>
        /// The phone number of the referral.
        /// </summary>
        public string Phone { get { return _referral.Phone; } }
        /// <summary>
        /// The phone number's extension, if any.
        /// </summary>
        public string Phone_ext { get { return _referral.Phone_ext; } }
        /// <summary>
        /// The alternate phone number.
        /// </summary>
        public string OtherPhone { get { return _referral.Other_phone; } }
        /// <summary>
        /// The fax number of the referral.
        /// </summary>
        public string Fax { get { return _referral.Fax; } }

        public Referral()
        {
        }
        public Referral(v_Referral r)
        {
            // The row is stored as passed. Every property reads it directly.
            _referral = r;
        }
    }
}
