using System;
using ValtaNix.Common.Interfaces;
using Rallato.Persist.Core;
using Rallato.PORep.eDex;

namespace ValtaNix.Common.Classes
{
    /// <summary>
    /// Editable wrapper over an address-book contact. The setters change only the held record, and
    /// changes are persisted only through Update.
    /// </summary>
    class eDexContact : IRallatoContact
    {
        private eDexContactRecord _rec;

        /// <summary>
        /// Public so LoadAll can build it by reflection; the class itself stays internal to this assembly.
        /// </summary>
        public eDexContact(eDexContactRecord rec)
        {
            _rec = rec;
        }

        /// <summary>
        /// The Company name associated with this contact.
        /// </summary>
        public string CompanyName
        {
            get
            {
                return _rec.Companyname;
            }
            set
            {
                _rec.Companyname = value;
            }
        }

        /// <summary>
        /// The Personal contact name.
        /// </summary>
        public string ContactName
        {
            get
            {
                return _rec.Contactname;
            }
            set
            {
                _rec.Contactname = value;
            }
        }

        /// <summary>
        /// The ID for this contact.
        /// </summary>
        public int ContactID
        {
            get
            {
                return _rec.Contactid;
            }
        }

        /// <summary>
        /// The ContactCategory ID for this contact.
        /// </summary>
        public int ContactCategoryID
        {
            get
            {
                return _rec.Contactcategoryid;
            }
            set
            {
                _rec.Contactcategoryid = value;
            }
        }

        /// <summary>
        /// The Addresses for this contact, delimited by line breaks.
        /// </summary>
        public string Addresses
        {
            get
            {
                return _rec.Addresses;
            }
            set
            {
                // Stored as one string. The line-break layout is not enforced here, so callers
                // must join and split the entries themselves.
                _rec.Addresses = value;
            }
        }

        /// <summary>
        /// The Phone numbers for this contact, delimited by line breaks.
        /// </summary>
        public string Phones
        {
            get
            {
                return _rec.Phones;
            }
            set
            {
                // Same rule as Addresses: one string, with any line-break splitting left to the
                // caller.
                _rec.Phones = value;
            }
        }

        /// <summary>
        /// The Email address for this contact.
        /// </summary>
        public string Email
        {
            get
            {
                return _rec.Emailaddress;
            }
            set
            {
                _rec.Emailaddress = value;
            }
        }

        /// <summary>
        /// The Url for this contact.
        /// </summary>
        public string Url
        {
            get
            {
                return _rec.Companyurl;
            }
            set
            {
                _rec.Companyurl = value;
            }
        }

        /// <summary>
        /// Modified time for this contact.
        /// </summary>
        public DateTime ModifiedTime { get { return _rec.AutoModifiedTime; } }

        /// <summary>
        /// True if this Contact's record has been modified since it has been loaded.
        /// </summary>
        public bool IsStale { get { return _rec.DataIsStale(null); } }

        /// <summary>
        /// Save or change this Contact.
        /// </summary>
        /// <returns></returns>
        public bool Update()
        {
            // A ContactID of 0 means the contact has not been stored yet, so Save inserts it.
            // Otherwise Update writes the changes over the existing row.
            if (ContactID == 0)
            {
                return _rec.Save(null);
            }
            else
            {
                return _rec.Update(null);
            }
        }

        /// <summary>
        /// Delete this Contact
        /// </summary>
        /// <returns></returns>
        public bool Delete()
        {
            return _rec.Delete();
        }
    }
}
