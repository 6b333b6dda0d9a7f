/*
 * Exposes one row of a batch-claims view through IRallatoBatchClaims, combining patient, address
 * and claim columns, including secondary-insurance fields, in a single read-only object. Every
 * property is a getter that returns the matching field of the wrapped record at the moment it is
 * read; nothing is cached, converted or validated. The constructor does not check the record for
 * null, so a null record fails only when a property is first read.
 */
using System;
using ValtaNix.Common.Interfaces;
using Rallato.PORep.ViewBasedClasses;
using Rallato.Persist.Core;
using Rallato.Common.Insurance.Claims;
using Rallato.Common.Person;
using Rallato.Common.Insurance;

namespace ValtaNix.Common.Classes
{
    class BatchClaims : IRallatoBatchClaims
    {
        /// <summary>
        /// Sole data source for every property; set once in the constructor and never replaced.
        /// </summary>
        private v_BatchClaim _batchClaims;
        private Connection _connection;

        public BatchClaims(v_BatchClaim rec)
        {
            _batchClaims = rec;
        }

        #region IRallatoBatchClaims Members

        /// <summary>
        /// The patient id appears twice in the row, here and as _claim_patid; the two are read from
        /// separate columns and are not compared.
        /// </summary>
        public int _patient_patid
        {
            get { return _batchClaims.Patient_patid; }
        }

        public string _patient_lastname
        {
            get { return _batchClaims.Patient_lastname; }
        }

        public string _patient_firstname
        {
            get { return _batchClaims.Patient_firstname; }
        }

        public string _patient_mi
        {
            get { return _batchClaims.Patient_mi; }
        }

        public string _patient_ssn
        {
            get { return _batchClaims.Patient_ssn; }
        }

        /// <summary>
        /// Coded patient values such as gender, status and family position are returned as raw
        /// bytes with no mapping to names.
        /// </summary>
        public byte _patient_gender
        {
            get { return _batchClaims.Patient_gender; }
        }

        public byte _patient_status
        {
            get { return _batchClaims.Patient_status; }
        }

        public byte _patient_fampos
        {
            get { return _batchClaims.Patient_fampos; }
        }

        /// <summary>
        /// _patient_addrid and _address_addrid are likewise separate columns of the same row and
        /// are passed through independently.
        /// </summary>
        public int _patient_addrid
        {
            get { return _batchClaims.Patient_addrid; }
        }

        public DateTime _patient_birthdate
        {
            get { return _batchClaims.Patient_birthdate; }
        }

        public byte _patient_priminsrel
        {
            get { return _batchClaims.Patient_priminsrel; }
        }

        public byte _patient_secinsrel
        {
            get { return _batchClaims.Patient_secinsrel; }
        }

        /// <summary>
        /// Only a primary insured id is exposed on the patient side; the secondary insured id comes
        /// from the claim columns as _claim_secinsuredid.
        /// </summary>
        public int _patient_priminsuredid
        {
            get { return _batchClaims.Patient_priminsuredid; }
        }

        public int _address_addrid
        {
            get { return _batchClaims.Address_addrid; }
        }

        public string _address_street1
        {
            get { return _batchClaims.Address_street1; }
        }

        public string _address_street2
        {
            get { return _batchClaims.Address_street2; }
        }

        public string _address_city
        {
            get { return _batchClaims.Address_city; }
        }

        public string _address_state
        {
            get { return _batchClaims.Address_state; }
        }

        public string _address_zipcode
        {
            get { return _batchClaims.Address_zipcode; }
        }

        public string _address_phone
        {
            get { return _batchClaims.Address_phone; }
        }

        /// <summary>
        /// Claim columns follow; the sec-prefixed members below form a parallel set of insurer,
        /// party, insured, employer and id-number values for a second insurance.
        /// </summary>
        public int _claim_claimid
        {
            get { return _batchClaims.Claim_claimid; }
        }

        public int _claim_insid
        {
            get { return _batchClaims.Claim_insid; }
        }

        public int _claim_patid
        {
            get { return _batchClaims.Claim_patid; }
        }

        public int _claim_inspartyid
        {
            get { return _batchClaims.Claim_inspartyid; }
        }

        public int _claim_empid
        {
            get { return _batchClaims.Claim_empid; }
        }

        public int _claim_claiminfid
        {
            get { return _batchClaims.Claim_claiminfid; }
        }

        public string _claim_provid
        {
            get { return _batchClaims.Claim_provid; }
        }

        public DateTime _claim_dateofclaim
        {
            get { return _batchClaims.Claim_dateofclaim; }
        }

        public string _claim_idnum
        {
            get { return _batchClaims.Claim_idnum; }
        }

        public int _claim_secinspartyid
        {
            get { return _batchClaims.Claim_secinspartyid; }
        }

        public int _claim_secinsid
        {
            get { return _batchClaims.Claim_secinsid; }
        }

        public int _claim_secinsuredid
        {
            get { return _batchClaims.Claim_secinsuredid; }
        }

        public int _claim_secempid
        {
            get { return _batchClaims.Claim_secempid; }
        }

        /// <summary>
        /// Unlike the other sec members this is a byte flag, returned as stored.
        /// </summary>
        public byte _claim_secsignonfileflg
        {
            get { return _batchClaims.Claim_secsignonfileflg; }
        }

        public string _claim_secidnum
        {
            get { return _batchClaims.Claim_secidnum; }
        }

        public string _claim_renderprovid
        {
            get { return _batchClaims.Claim_renderprovid; }
        }

        public string _claim_payrscid
        {
            get { return _batchClaims.Claim_payrscid; }
        }

        public byte _patient_student_status
        {
            get { return _batchClaims.Patient_student_status; }
        }

        /// <summary>
        /// The only short-typed member; the flag is returned without interpretation.
        /// </summary>
        public short _sent_status_flag
        {
            get { return _batchClaims.Sent_status_flag; }
        }

        public Byte _claim_type
        {
            get { return _batchClaims.Claim_type; }
        }

        public Byte _ins_type
        {
            get { return _batchClaims.Ins_type; }
        }

        /// <summary>
        /// Written as a block getter but behaves like the others, returning the record's Claim_guid
        /// directly.
        /// </summary>
        public string _claim_guid
        {
            get 
            {
                return _batchClaims.Claim_guid;
            }
        }

        #endregion
    }
}
