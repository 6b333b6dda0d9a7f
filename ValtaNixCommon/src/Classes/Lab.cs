using ValtaNix.Common.Interfaces;
using Rallato.Persist.Core;
using Rallato.PORep.ViewBasedClasses;

namespace ValtaNix.Common.Classes
{
    class Lab : IRallatoLab
    {
        /// <summary>
        /// Assigned only by the constructor that takes a v_Lab. Every property reads it without a
        /// null check.
        /// </summary>
        private v_Lab _lab;

        /// <summary>
        /// The ID of the lab.
        /// </summary>
        public int LabID { get { return _lab.Lab_id; } }
        /// <summary>
        /// The name of the lab.
        /// </summary>
        public string Name { get { return _lab.Name; } }
        /// <summary>
        /// The address of the lab, Line 1.
        /// </summary>
        public string Address_Line1 { get { return _lab.Address_line1; } }
        /// <summary>
        /// The address of the lab, Line 2.
        /// </summary>
        public string Address_Line2 { get { return _lab.Address_line2; } }
        /// <summary>
        /// The city of the lab's address.
        /// </summary>
        public string City { get { return _lab.City; } }
        /// <summary>
        /// The state of the lab's address.
        /// </summary>
        public string State { get { return _lab.State; } }
        /// <summary>
        /// The zip code of the lab's address.
        /// </summary>
        public string Zip { get { return _lab.Zip_code; } }
        /// <summary>
        /// The phone number of the lab.
        /// </summary>
        public string Phone { get { return _lab.Phone; } }
        /// <summary>
        /// The extension to the phone number.
        /// </summary>
        public string PhoneExt { get { return _lab.Phone_ext; } }
        /// <summary>
        /// The name of the lab's contact.
        /// </summary>
        public string Contact { get { return _lab.Contact; } }
        /// <summary>
        /// The email address of the lab.
        /// </summary>
        public string Email { get { return _lab.Email; } }
        /// <summary>
        /// The office's fax number.
        /// </summary>
        public string Fax { get { return _lab.Fax; } }

        public Lab()
        {
        }

        public Lab(v_Lab lab)
        {
            // The lab row is stored as given. The properties expose its columns unchanged, with
            // Zip reading Zip_code.
            _lab = lab;
        }
    }
}
