using System;
using ValtaNix.Common.Interfaces;
using Rallato.PORep.ViewBasedClasses;
using Rallato.Common.APICore;
using Rallato.Persist.Core;

namespace ValtaNix.Common.Classes
{
    /// <summary>
    /// Class used to access provider records. Providers are doctors and dentist at the clinic.
    /// </summary>
    class Provider : IRallatoProvider
    {
        /// <summary>
        /// The provider row used by every property, set by the constructors.
        /// </summary>
        private v_Provider _provider;
        public Provider(v_Provider rec)
        {
            // The row is stored as passed, with no null check.
            _provider = rec;
        }
        public Provider(String provID)
        {
            using (Connection connection = new Manager().CreateConnection())
                _provider = connection.GetEntity<v_Provider>(provID);
        }

       /// <summary>
       /// The ID of this provider. (DENTIST, DENTIST1, and DENTIST2x are system provider ID).
       /// </summary>
       public string ID
        {
            // The ID is a string key, not a number. System provider IDs come back in the same form
            // as any other provider's ID.
            get { return _provider.Provider_id; }
        }
        /// <summary>
        /// The provider's first name.
        /// </summary>
        public string FirstName
        {
            get { return _provider.First_name; }
        }
        /// <summary>
        /// The provider's last names.
        /// </summary>
        public string LastName
        {
            get { return _provider.Last_name; }
        }
        /// <summary>
        /// The provider's middle initial. Returns "" if none.
        /// </summary>
        public string MI { 
            get { return _provider.Mi; }
        }
        /// <summary>
        /// The provider's work phone number.
        /// </summary>
        public string Phone { 
            get { return _provider.Work_phone; }
        }
        /// <summary>
        /// The provider's phone extension.
        /// </summary>
        public string PhoneExt { 
            get { return _provider.Work_phone_ext; }
        }
        /// <summary>
        /// The provider's TAX ID.
        /// </summary>
        public string TaxID {
            // TaxID maps to the view's Tin column.
            get { return _provider.Tin; }
        }
        /// <summary>
        /// The providers National Provider ID.
        /// </summary>
        public string NationalProviderID {
            get { return _provider.Npi; }
        }
        /// <summary>
        /// The provider's office's address Line 1.
        /// </summary>
        public string Address_Line1 {
            get { return _provider.Address_Line1; }
        }
        /// <summary>
        /// The provider's address Line 2.
        /// </summary>
        public string Address_Line2 {
            get { return _provider.Address_Line2; }
        }
        /// <summary>
        /// The provider's address's city.
        /// </summary>
        public string City {
            get { return _provider.City; }
        }
        /// <summary>
        /// The provider's address's state.
        /// </summary>
        public string State {
            get { return _provider.State; }
        }
        /// <summary>
        /// the provider's zipcdoe.
        /// </summary>
        public string Zip_code {
            get { return _provider.Zip_code; }
        }
        /// <summary>
        /// The provider's state ID, if applicable.
        /// </summary>
        public string State_id {
            get { return _provider.State_ID; }
        }
        /// <summary>
        /// The provider's Medicaid ID, if applicable.
        /// </summary>
        public string Medicaid_id {
            get { return _provider.Medicaid_id; }
        }
        /// <summary>
        /// The provider's Drug ID, if applicable.
        /// </summary>
        public string Drug_id {
            get { return _provider.Drug_id; }
        }
        /// <summary>
        /// The provider's Blue Cross ID.
        /// </summary>
        public string Bluecross_id {
            get { return _provider.Bluecross_id; }
        }
        /// <summary>
        /// The provider's Prov Num
        /// </summary>
        public string Prov_num {
            get { return _provider.Prov_num; }
        }
        /// <summary>
        /// Other Provider ID
        /// </summary>
        public string Other_id {
            get { return _provider.Other_id; }
        }
        /// <summary>
        /// If provider is a secondary provider, this method will return true.
        /// The provider will not show on a claim if this is true.
        /// </summary>
        public bool IsSecondaryProvider 
        { 
            get
            {
                // The stored flag is numeric, and any non-zero value gives true. For example, 1
                // gives true and 0 gives false.
                if(_provider.IsSecondaryProvider != 0) return true;
                return false;
            }
        }

        /// <summary>
        /// Returns true if the provider contains an FLD Prov Num.
        /// </summary>
        public bool IsBlueShield { 
            get
            {
                // Uses the same non-zero-means-true rule as IsSecondaryProvider.
                if(_provider.IsBlueShield != 0) return true;
                return false;
            }
        }

        /// <summary>
        /// Returns true if the provider's last name is identical to the provider's office's name.
        /// </summary>
        public bool IsNonPerson { 
            get
            {
                // Returned as stored. The name comparison described above is not done in this
                // class.
                return _provider.IsNonPerson;
            }
        }

        /// <summary>
        /// Returns true if the provider is inactive.
        /// </summary>
        public bool Inactive { 
            get
            {
                return _provider.Inactive;
            }
        }
        /// <summary>
        /// Returns the Pelnero ID of the provider's specialty.
        /// Use this to get the specialty based off of the DEF_TABLE.
        /// </summary>
        public int Specialty_id { 
            get
            {
                // This ID is the one DEF_Specialty.ID holds. Referral.SpecialtyText uses the same
                // kind of ID to load a description.
                return _provider.Specialty_id;
            }
        }
    }
}
