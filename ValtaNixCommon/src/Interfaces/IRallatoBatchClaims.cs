using System;
using Rallato.Common.Appointment;
using Rallato.PORep.Supporting.BatchESubmission;

namespace ValtaNix.Common.Interfaces
{
    /// <summary>
    /// Claim data that is ready for billing, required for CMS-1500 claims
    /// </summary>
    public interface IRallatoBatchClaims
    {
        /// <summary>
        /// Patient id
        /// </summary>
        int _patient_patid
        {
            get;
        }

        /// <summary>
        /// Patient last name
        /// </summary>
        string _patient_lastname
        {
            get;
        }

        /// <summary>
        /// Patient first name
        /// </summary>
        string _patient_firstname
        {
            get;
        }

        /// <summary>
        /// Patient middle name
        /// </summary>
        string _patient_mi
        {
            get;
        }

        /// <summary>
        /// Patient SSN
        /// </summary>
        string _patient_ssn
        {
            get;
        }

        /// <summary>
        /// Patient gender
        /// </summary>
        byte _patient_gender
        {
            get;
        }

        /// <summary>
        /// Patient status
        /// </summary>
        byte _patient_status
        {
            get;
        }

        /// <summary>
        /// Patient family position
        /// </summary>
        byte _patient_fampos
        {
            get;
        }

        /// <summary>
        /// Patient address id
        /// </summary>
        int _patient_addrid
        {
            get;
        }

        /// <summary>
        /// Patient birthdate
        /// </summary>
        DateTime _patient_birthdate
        {
            get;
        }

        /// <summary>
        /// Patient primary insurance relationship
        /// </summary>
        byte _patient_priminsrel
        {
            get;
        }

        /// <summary>
        /// Patient secondary insurance relationship
        /// </summary>
        byte _patient_secinsrel
        {
            get;
        }

        /// <summary>
        /// ID of the primary insured on file for the patient
        /// </summary>
        int _patient_priminsuredid
        {
            get;
        }

        /// <summary>
        /// Address id of the patient
        /// </summary>
        int _address_addrid
        {
            get;
        }

        /// <summary>
        /// Street 1 of the patient address
        /// </summary>
        string _address_street1
        {
            get;
        }

        /// <summary>
        /// Street 2 of the patient address
        /// </summary>
        string _address_street2
        {
            get;
        }

        /// <summary>
        /// City of the patient address
        /// </summary>
        string _address_city
        {
            get;
        }

        /// <summary>
        /// State of the patient address
        /// </summary>
        string _address_state
        {
            get;
        }

        /// <summary>
        /// Zipcode of the patient address
        /// </summary>
        string _address_zipcode
        {
            get;
        }

        /// <summary>
        /// Phone of the patient address
        /// </summary>
        string _address_phone
        {
            get;
        }

        /// <summary>
        /// Claim ID for the insurance/patient
        /// </summary>
        int _claim_claimid
        {
            get;
        }

        /// <summary>
        /// Claim insurance ID
        /// </summary>
        int _claim_insid
        {
            get;
        }

        /// <summary>
        /// Claim patient ID
        /// </summary>
        int _claim_patid
        {
            get;
        }

        /// <summary>
        /// Claim insurance party ID
        /// </summary>
        int _claim_inspartyid
        {
            get;
        }

        /// <summary>
        /// Claim employer id
        /// </summary>
        int _claim_empid
        {
            get;
        }

        /// <summary>
        /// Claim party id
        /// </summary>
        int _claim_claiminfid
        {
            get;
        }

        /// <summary>
        /// Claim provider ID
        /// This ID will match one of the following from the appointment the claim originated from:
        /// Provider ID
        /// Addtional Provider ID
        /// Staff ID
        /// Visting Provider ID
        /// </summary>
        string _claim_provid
        {
            get;
        }

        /// <summary>
        /// Claim date
        /// </summary>
        DateTime _claim_dateofclaim
        {
            get;
        }

        /// <summary>
        /// Claim ID - not used when claim is for Medicare, see
        /// Rallato.PORep.Supporting.BatchESubmission.BatchClaims class
        /// </summary>
        string _claim_idnum
        {
            get;
        }

        /// <summary>
        /// Secondary party id to the claim
        /// </summary>
        int _claim_secinspartyid
        {
            get;
        }

        /// <summary>
        /// Secondary party insurance id
        /// </summary>
        int _claim_secinsid
        {
            get;
        }

        /// <summary>
        /// Secondary party insured id
        /// </summary>
        int _claim_secinsuredid
        {
            get;
        }

        /// <summary>
        /// Secondary party employer id
        /// </summary>
        int _claim_secempid
        {
            get;
        }

        /// <summary>
        /// Secondary party signature on file
        /// </summary>
        byte _claim_secsignonfileflg
        {
            get;
        }

        /// <summary>
        /// Secondary party ID - not used when claim is for Medicare, see
        /// Rallato.PORep.Supporting.BatchESubmission.BatchClaims class
        /// </summary>
        string _claim_secidnum
        {
            get;
        }

        /// <summary>
        /// Claim rendering provider
        /// This ID will match one of the following from the appointment the claim originated from:
        /// Provider ID
        /// Addtional Provider ID
        /// Staff ID
        /// Visting Provider ID
        /// </summary>
        string _claim_renderprovid
        {
            get;
        }

        /// <summary>
        /// Claims PCR ID
        /// </summary>
        string _claim_payrscid
        {
            get;
        }

        /// <summary>
        /// Patient student status
        /// </summary>
        byte _patient_student_status
        {
            get;
        }

        /// <summary>
        /// Claim sent flag
        /// </summary>
        short _sent_status_flag
        {
            get;
        }

        /// <summary>
        /// Claim type
        /// </summary>
        byte _claim_type
        {
            get;
        }

        /// <summary>
        /// Insurance type
        /// </summary>
        byte _ins_type
        {
            get;
        }

        /// <summary>
        /// Claim GUID
        /// </summary>
        string _claim_guid
        {
            get;
        }

    }
}
