using System;
using ValtaNix.Common.Interfaces;
using Rallato.PORep.ViewBasedClasses;
using Rallato.Persist.Core;

namespace ValtaNix.Common.Classes
{
    /// <summary>
    /// Class used to access unsent/pending claims.
    /// This can be used by vendors for automated claim submission applications
    /// or for accessing claim data for processing.
    /// </summary>
    class PendingClaims : IRallatoPendingClaims
    {
        /// <summary>
        /// Pending-claim row behind every property. This class offers no setters, so it is a
        /// read-only snapshot of the row as loaded.
        /// </summary>
        private DDP_PendingClaimsRec _pendingClaims;

        public PendingClaims(DDP_PendingClaimsRec rec)
        {
            // The row is stored as passed, with no null check.
            _pendingClaims = rec; 
        }

        /// <summary>
        /// Time stamp for the last time this object was modified.
        /// </summary>
        public DateTime modified_time_stamp
        {
            // The record's automatic modification stamp. It can be used to tell whether a claim
            // changed between two reads.
            get {return _pendingClaims.AutoModifiedTime;}
        }
        /// <summary>
        /// The Claim table unique ID.
        /// </summary>
        public int claim_id
        {
            // This is the Claim table ID, the same one ClaimSubscriberInfo exposes as _claim_id.
            // That makes it the field for matching a pending claim to its subscriber details.
            get { return _pendingClaims.Claim_id; }
        }
        /// <summary>
        /// The claim GUID.
        /// </summary>
        public string claim_guid
        {
            get { return _pendingClaims.Claim_guid; }
        }
        /// <summary>
        /// The sent claim status given by his byte: 0, 1, 2, or 3.
        /// </summary>
        public byte sent_claim_status
        {
            // The raw byte is returned. This class does not map the four status values to names.
            get { return _pendingClaims.Sent_claim_status; }
        }
        /// <summary>
        /// The date the claim was last sent or resent.
        /// </summary>
        public DateTime claim_date_sent
        {
            get { return _pendingClaims.Claim_date_sent; }
        }
        /// <summary>
        /// The date that the claim was generated.
        /// </summary>
        public DateTime date_of_claim
        {
            get { return _pendingClaims.Date_of_claim; }
        }
        /// <summary>
        /// The date a Tracer Report was sent for this claim.
        /// (1/1/00 12:00:00 AM) if never.
        /// </summary>
        public DateTime claim_tracer_date
        {
            // DateTime cannot be null, so a claim with no tracer report carries the fixed "never"
            // date named above. Callers should compare against that value rather than test for
            // null.
            get { return _pendingClaims.Claim_tracer_date; }
        }
        /// <summary>
        /// The date the claim status was put on hold.
        /// (1/1/00 12:00:00 AM) if never.
        /// </summary>
        public DateTime claim_onhold_date
        {
            // Uses the same "never" date convention as claim_tracer_date.
            get { return _pendingClaims.Claim_onhold_date; }
        }
        /// <summary>
        /// The date the claim was last resent.
        /// (1/1/00 12:00:00 AM) if never.
        /// </summary>
        public DateTime claim_resent_date
        {
            // Uses the same "never" date convention as claim_tracer_date.
            get { return _pendingClaims.Claim_resent_date; }
        }
        /// <summary>
        /// The insurance carriers unique ID
        /// </summary>
        public int inscarrier_insid
        {
            get { return _pendingClaims.Inscarrier_insid; }
        }
        /// <summary>
        /// The insurance carrier's name.
        /// </summary>
        public string inscarrier_insconame
        {
            get { return _pendingClaims.Inscarrier_insconame; }
        }
        /// <summary>
        /// The claim insurance carrier's group name.
        /// </summary>
        public string inscarrier_groupname
        {
            get { return _pendingClaims.Inscarrier_groupname; }
        }
        /// <summary>
        /// The claim insurance carrier's phone number.
        /// </summary>
        public string inscarrier_phone
        {
            get { return _pendingClaims.Inscarrier_phone; }
        }
        /// <summary>
        /// The claim insurance carrier's phone number's extention.
        /// </summary>
        public string inscarrier_phoneext
        {
            get { return _pendingClaims.Inscarrier_phoneext; }
        }
        /// <summary>
        /// The claim insurance carrier's group number.
        /// </summary>
        public string inscarrier_groupnum
        {
            get { return _pendingClaims.Inscarrier_groupnum; }
        }
        /// <summary>
        /// The patient unique ID.
        /// </summary>
        public int patient_patid
        {
            // The patient ID is separate from the subscriber fields below. The patient and the
            // subscriber on a claim are read from different columns.
            get { return _pendingClaims.Patient_patid; }
        }
        /// <summary>
        /// The claim patient's last name.
        /// </summary>
        public string patient_lastname
        {
            get { return _pendingClaims.Patient_lastname; }
        }
        /// <summary>
        /// The claim patient's first name.
        /// </summary>
        public string patient_firstname
        {
            get { return _pendingClaims.Patient_firstname; }
        }
        /// <summary>
        /// The claim patient's middle initial.
        /// </summary>
        public string patient_mi
        {
            get { return _pendingClaims.Patient_mi; }
        }
        /// <summary>
        /// The claim patient's birth date.
        /// </summary>
        public DateTime patient_birthdate
        {
            get { return _pendingClaims.Patient_birthdate; } 
        }
        /// <summary>
        /// The claim subscriber's last name.
        /// </summary>
        public string subscriber_lastname
        {
            get { return _pendingClaims.Subscriber_lastname; }
        }
        /// <summary>
        /// The claim subscriber's first name.
        /// </summary>
        public string subscriber_firstname
        {
            get { return _pendingClaims.Subscriber_firstname; }
        }
        /// <summary>
        /// The claim subscriber's middle initial.
        /// </summary>
        public string subscriber_mi
        {
            get { return _pendingClaims.Subscriber_mi; }
        }
        /// <summary>
        /// The signed on file status for this claim returns one of three possible bytes:
        /// 0 Not Applicable
        /// 1 Yes (Signed on file)
        /// 2 No (signed on face)
        /// </summary>
        public byte claim_signonfile
        {
            // The raw byte is passed through. Values outside the three listed codes are not
            // filtered here.
            get { return _pendingClaims.Claim_signonfile; }
        }
        /// <summary>
        /// The claim ID number .
        /// </summary>
        public string claim_idnum
        {
            get { return _pendingClaims.Claim_idnum; }
        }
        /// <summary>
        /// The claim's insurance estimate.
        /// </summary>
        public decimal claim_ins_est
        {
            // The estimate and the total billed are separate stored amounts. This class neither
            // compares nor derives one from the other.
            get { return _pendingClaims.Claim_ins_est; }
        }
        /// <summary>
        /// The claim's total billed.
        /// </summary>
        public decimal claim_total_billed
        {
            get { return _pendingClaims.Claim_total_billed; }
        }
    }
}
