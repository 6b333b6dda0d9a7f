using ValtaNix.Common.Interfaces;
using Rallato.PORep.ViewBasedClasses;
using Rallato.Common.APICore;
using Rallato.Persist.Core;

namespace ValtaNix.Common.Classes
{
    /// <summary>
    /// Class used to access staff records.
    /// </summary>
    class Staff : IRallatoStaff
    {
        /// <summary>
        /// The staff row behind every property. All members are read-only pass-throughs of its
        /// columns.
        /// </summary>
        private v_Staff _staff; 

        public Staff(v_Staff rec)
        {
            // The row is stored as passed, with no null check. ID is a string key, like
            // Provider.ID.
            _staff = rec;
        }
        /// <summary>
        /// The ID of the referring staff.
        /// </summary>
        public string ID { get { return _staff.Staff_id; } }
        /// <summary>
        /// The suffix of the staff.
        /// </summary>
        public string Suffix { get { return _staff.Suffix; } }
        /// <summary>
        /// The staff's first name.
        /// </summary>
        public string FirstName { get { return _staff.First_name; } }
        /// <summary>
        /// The staff's last name.
        /// </summary>
        public string LastName { get { return _staff.Last_name; } }
        /// <summary>
        /// The staff's middle initial.
        /// </summary>
        public string MI { get { return _staff.Mi; } }
        /// <summary>
        /// The staff's work phone number.
        /// </summary>
        public string Phone { get { return _staff.Work_phone; } }
        /// <summary>
        /// The staff's work phone extension.
        /// </summary>
        public string PhoneExt { get { return _staff.Work_phone_ext; } }
        /// <summary>
        /// The staff's office address line 1.
        /// </summary>
        public string Address_Line1 { get { return _staff.Address_line1; } }
        /// <summary>
        /// The staff's office address line 2.
        /// </summary>
        public string Address_Line2 { get { return _staff.Address_line2; } }
        /// <summary>
        /// The staff's office address city.
        /// </summary>
        public string City { get { return _staff.City; } }
        /// <summary>
        /// The staff's office address state.
        /// </summary>
        public string State { get { return _staff.State; } }
        /// <summary>
        /// The staff's office address zip code.
        /// </summary>
        public string Zip_code { get { return _staff.Zip_code; } }
        /// <summary>
        /// True, if this staff record is a non-person.
        /// </summary>
        public bool IsNonPerson { get { return _staff.IsNonPerson; } }
        /// <summary>
        /// True, if this staff record is inactive.
        /// </summary>
        public bool Inactive { get { return _staff.Inactive; } }
    }
}
