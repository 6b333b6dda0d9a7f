/*
 * Gives read-only access to a stored address through IRallatoAddress by wrapping a v_Address
 * record; each property returns the matching record field when it is read, with no caching or
 * conversion.
 */
using System;
using ValtaNix.Common.Interfaces;
using Rallato.PORep.ViewBasedClasses;

namespace ValtaNix.Common.Classes
{
    class Address : IRallatoAddress
    {
        private v_Address _addr;
        /// <summary>
        /// Keeps the record as given without a null check, so a null record throws only when a
        /// property is first read.
        /// </summary>
        public Address(v_Address rec)
        {
            _addr = rec;
        }

        public int address_addrid
        {
            get { return _addr.Address_addrid; }
        }

        public string address_street1
        {
            get { return _addr.Address_street1; }
        }

        public string address_city
        {
            get { return _addr.Address_city; }
        }

        public string address_country
        {
            get { return _addr.Address_country; }
        }

        public string address_phoneext
        {
            get { return _addr.Address_phoneext; }
        }

        /// <summary>
        /// Returned as the raw byte stored in the record.
        /// </summary>
        public Byte address_ptrcount
        {
            get { return _addr.Address_ptrcount; }
        }

        public string address_state
        {
            get { return _addr.Address_state; }
        }

        public string address_zipcode
        {
            get { return _addr.Address_zipcode; }
        }

        public string address_phone
        {
            get { return _addr.Address_phone; }
        }

        public string address_street2
        {
            get { return _addr.Address_street2; }
        }
    }
}
