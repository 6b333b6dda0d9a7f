using System;
using ValtaNix.Common.Interfaces;
using Rallato.PORep.ViewBasedClasses;
using Rallato.Persist.Core;

namespace ValtaNix.Common.Classes
{
    /// <summary>
    /// Class used to access the subscriber on a claim.
    /// This can be used by vendors for automated claim submission applications
    /// or for accessing claim data for processing.
    /// </summary>
    class ClaimSubscriberInfo : IRallatoClaimSubscriberInfo
    {
        /// <summary>
        /// The view row behind every property. This wrapper keeps no other state and offers no
        /// setters, so a vendor can read claim subscriber data but cannot change it through this
        /// class.
        /// </summary>
        private v_ClaimSubscriberInfo _claimSubscriberInfo;

        /// <summary>
        /// The record is stored exactly as passed, with no null check. Every getter below reads it
        /// directly, so the caller must supply a loaded view row.
        /// </summary>
        public ClaimSubscriberInfo(v_ClaimSubscriberInfo rec)
        {
            _claimSubscriberInfo = rec; 
        }

      /// <summary>
      /// The Claim table unique ID.
      /// </summary>
        public int _claim_id
        {
            get { return _claimSubscriberInfo.Claim_id; } 
        }
        /// <summary>
        /// The claim GUID.
        /// </summary>
        public string _claim_guid
        {
            get { return _claimSubscriberInfo.Claim_guid; }
        }
        /// <summary>
        /// Claim subscriber's last name.
        /// </summary>
        public string _subscriber_lastname
        {
            get { return _claimSubscriberInfo.Subscriber_lastname; }
        }
        /// <summary>
        /// Claim subscriber's first name.
        /// </summary>
        public string _subscriber_firstname
        {
            get { return _claimSubscriberInfo.Subscriber_firstname; }
        }
        /// <summary>
        /// Claim subscriber's middle initial.
        /// </summary>
        public string _subscriber_mi
        {
            get { return _claimSubscriberInfo.Subscriber_mi; } 
        }
        /// <summary>
        /// Claim subscriber's street address.
        /// </summary>
        public string _subscriber_street1
        {
            get { return _claimSubscriberInfo.Subscriber_street1; } 
        }
        /// <summary>
        /// Claim subscriber's street address line 2.
        /// </summary>
        public string _subscriber_street2
        {
            get { return _claimSubscriberInfo.Subscriber_street2; }
        }
        /// <summary>
        /// Claim subscriber's city address.
        /// </summary>
        public string _subscriber_city
        {
            get { return _claimSubscriberInfo.Subscriber_city; }
        }
        /// <summary>
        /// Claim subscriber's state.
        /// </summary>
        public string _subscriber_state
        {
            get { return _claimSubscriberInfo.Subscriber_state; }
        }
        /// <summary>
        /// Claim subscriber's zip.
        /// </summary>
        public string _subscriber_zipcode
        {
            get { return _claimSubscriberInfo.Subscriber_zipcode; }
        }
        /// <summary>
        /// Claim subscriber's birth date.
        /// </summary>
        public DateTime _subscriber_birthdate
        {
            // Returned exactly as the view holds it. No default or conversion is applied here for
            // a missing birth date.
            get { return _claimSubscriberInfo.Subscriber_birthdate; }
        }
        /// <summary>
        /// Claim subscriber's gender.
        /// </summary>
        public byte _subscriber_gender
        {
            get
            {
                // This is the raw byte from the view. The class does no mapping to names, so
                // callers have to interpret the code values themselves.
                return _claimSubscriberInfo.Subscriber_gender; 
            }
        }
        /// <summary>
        /// Claim subscribers group number.
        /// </summary>
        public string _subscriber_ins_groupnum
        {
            get
            {
                return _claimSubscriberInfo.Subscriber_ins_groupnum;
            }
        }
    }
}
