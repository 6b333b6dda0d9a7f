/*
 * Wraps one employer view record and exposes its fields read-only through the employer interface.
 * Every property reads the stored record directly, with no database access, conversion or caching
 * of its own.
 */
using Rallato.PORep.ViewBasedClasses;

namespace ValtaNix.Common.Classes
{
    class Employer : ValtaNix.Common.Interfaces.IRallatoEmployer
    {
        /// <summary>
        /// Set once by the constructor and read by every property.
        /// </summary>
        v_Employer _employer;

        /// <summary>
        /// A null record is not checked here and only fails with an exception on the first property
        /// read.
        /// </summary>
        public Employer(v_Employer rec)
        {
            _employer = rec;
        }

        public int ID
        {
            get
            {
                return _employer.Employer_id;
            }
        }

        public string Name
        {
            get
            {
                return _employer.Employer_name;
            }
        }

        public string Address_Line1
        {
            get
            {
                return _employer.Address_line1;
            }
        }

        public string Address_Line2
        {
            get
            {
                return _employer.Address_line2;
            }
        }

        public string City
        {
            get
            {
                return _employer.City;
            }
        }

        public string State
        {
            get
            {
                return _employer.State;
            }
        }

        public string Zip
        {
            get
            {
                return _employer.Zip_code;
            }
        }

        public string Phone
        {
            get
            {
                return _employer.Phone;
            }
        }
    }
}
