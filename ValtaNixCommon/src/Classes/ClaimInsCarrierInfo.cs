/*
 * Exposes an insurance carrier, the claim's link to that coverage and the insured's employer from
 * a DDP_ClaimInsCarrier row through IRallatoClaimInsCarrierInfo. Each property is a read-only
 * pass-through to the wrapped record's field of the same name, read at call time with no
 * conversion.
 */
using System;
using ValtaNix.Common.Interfaces;
using Rallato.PORep.ViewBasedClasses;

namespace ValtaNix.Common.Classes
{
    class ClaimInsCarrierInfo : IRallatoClaimInsCarrierInfo
    {
        /// <summary>
        /// Wrapped row, stored as given by the constructor with no null check, so a null row fails
        /// on the first property read.
        /// </summary>
        private DDP_ClaimInsCarrier _carrier;

        public ClaimInsCarrierInfo(DDP_ClaimInsCarrier rec)
        {
            _carrier = rec;
        }

        #region IRallatoClaimInsCarrierInfo Members

        /// <summary>
        /// Carrier columns; _inscarrier_insid and _claim_insid further down are separate columns
        /// and are returned independently, not cross-checked.
        /// </summary>
        public int _inscarrier_insid
        {
            get { return _carrier.Inscarrier_insid; }
        }

        public string _inscarrier_insconame
        {
            get { return _carrier.Inscarrier_insconame; }
        }

        public string _inscarrier_groupname
        {
            get { return _carrier.Inscarrier_groupname; }
        }

        public string _inscarrier_street1
        {
            get { return _carrier.Inscarrier_street1; }
        }

        public string _inscarrier_street2
        {
            get { return _carrier.Inscarrier_street2; }
        }

        public string _inscarrier_city
        {
            get { return _carrier.Inscarrier_city; }
        }

        public string _inscarrier_state
        {
            get { return _carrier.Inscarrier_state; }
        }

        public string _inscarrier_zipcode
        {
            get { return _carrier.Inscarrier_zipcode; }
        }

        public string _inscarrier_phone
        {
            get { return _carrier.Inscarrier_phone; }
        }

        public string _inscarrier_phoneext
        {
            get { return _carrier.Inscarrier_phoneext; }
        }

        public string _inscarrier_groupnum
        {
            get { return _carrier.Inscarrier_groupnum; }
        }

        public string _inscarrier_payerid
        {
            get { return _carrier.Inscarrier_payerid; }
        }

        /// <summary>
        /// Claim columns start here; the signature-on-file value is returned as a raw byte.
        /// </summary>
        public int _claim_insuredid
        {
            get { return _carrier.Claim_insuredid; }
        }

        public Byte _claim_sigonfile
        {
            get { return _carrier.Claim_sigonfile; }
        }

        public string _claim_idnum
        {
            get { return _carrier.Claim_idnum; }
        }

        /// <summary>
        /// Employer columns; _employer_empid and _claim_empid are likewise independent reads of two
        /// columns.
        /// </summary>
        public int _employer_empid
        {
            get { return _carrier.Employer_empid; }
        }

        public string _employer_name
        {
            get { return _carrier.Employer_name; }
        }

        public string _employer_street1
        {
            get { return _carrier.Employer_street1; }
        }

        public string _employer_street2
        {
            get { return _carrier.Employer_street2; }
        }

        public string _employer_city
        {
            get { return _carrier.Employer_city; }
        }

        public string _employer_state
        {
            get { return _carrier.Employer_state; }
        }

        public string _employer_zipcode
        {
            get { return _carrier.Employer_zipcode; }
        }

        public string _employer_phone
        {
            get { return _carrier.Employer_phone; }
        }

        /// <summary>
        /// The remaining claim ids sit after the employer group but come from the same row.
        /// </summary>
        public int _claim_insid
        {
            get { return _carrier.Claim_insid; }
        }

        public int _claim_inspartyid
        {
            get { return _carrier.Claim_inspartyid; }
        }

        public int _claim_empid
        {
            get { return _carrier.Claim_empid; }
        }

        public int _claim_claimid
        {
            get { return _carrier.Claim_claimid; }
        }

        #endregion
    }
}
