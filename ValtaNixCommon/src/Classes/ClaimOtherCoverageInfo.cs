/*
 * Gives read-only access to a claim's other-coverage details from a v_ClaimOtherCoverageInfo row.
 * These are the other subscriber's name, birth date and gender and the other insurer's address and
 * group number. Each getter returns the matching record field when read.
 */
using System;
using ValtaNix.Common.Interfaces;
using Rallato.PORep.ViewBasedClasses;

namespace ValtaNix.Common.Classes
{
    class ClaimOtherCoverageInfo : IRallatoClaimOtherCoverageInfo
    {
        /// <summary>
        /// Set once by the constructor without a null check.
        /// </summary>
        private v_ClaimOtherCoverageInfo _otherCoverageInfo;

        public ClaimOtherCoverageInfo(v_ClaimOtherCoverageInfo rec)
        {
            _otherCoverageInfo = rec;
        }

        #region IRallatoClaimOtherCoverageInfo Members

        public int _claim_id
        {
            get { return _otherCoverageInfo.Claim_id; }
        }

        public string _claim_guid
        {
            get { return _otherCoverageInfo.Claim_guid; }
        }

        public string _other_subscriber_lastname
        {
            get { return _otherCoverageInfo.Other_subscriber_lastname; }
        }

        public string _other_subscriber_firstname
        {
            get { return _otherCoverageInfo.Other_subscriber_firstname; }
        }

        public string _other_subscriber_mi
        {
            get { return _otherCoverageInfo.Other_subscriber_mi; }
        }

        /// <summary>
        /// Returned as a DateTime straight from the record; no check is made for an unset date.
        /// </summary>
        public DateTime _other_subscriber_birthdate
        {
            get { return _otherCoverageInfo.Other_subscriber_birthdate; }
        }

        /// <summary>
        /// Gender is passed through as a raw byte code.
        /// </summary>
        public Byte _other_subscriber_gender
        {
            get { return _otherCoverageInfo.Other_subscriber_gender; }
        }

        public string _other_ins_street1
        {
            get { return _otherCoverageInfo.Other_ins_street1; }
        }

        public string _other_ins_street2
        {
            get { return _otherCoverageInfo.Other_ins_street2; }
        }

        public string _other_ins_city
        {
            get { return _otherCoverageInfo.Other_ins_city; }
        }

        public string _other_ins_state
        {
            get { return _otherCoverageInfo.Other_ins_state; }
        }

        public string _other_ins_zipcode
        {
            get { return _otherCoverageInfo.Other_ins_zipcode; }
        }

        public string _other_ins_groupnum
        {
            get { return _otherCoverageInfo.Other_ins_groupnum; }
        }

        #endregion
    }
}
