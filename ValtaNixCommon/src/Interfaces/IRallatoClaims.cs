/*
 * Flattened, read-only view of one claim, as returned by IRallatoDataProvider.GetClaimByClaimID
 * and GetClaimByGuid. It joins patient, address, claim header, subscriber, billing and rendering
 * provider, other coverage, carrier and employer fields in one object, and carries the procedure
 * lines as a list of IRallatoClaimProcedureInfo. Several groups repeat members of the narrower
 * claim interfaces under the same names, so a caller can take this whole view or the smaller
 * lookups on the data provider.
 */
using System;
using System.Collections.Generic;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoClaims
    {
        int _patient_patid { get; }
        string _patient_lastname { get; }
        string _patient_firstname { get; }
        string _patient_mi { get; }

        string _patient_ssn { get; }
        /// <summary>
        /// _patient_gender, _patient_status and _patient_fampos are raw bytes with no enum type
        /// here, unlike IRallatoPatient.GenderEnum and StatusEnum.
        /// </summary>
        byte _patient_gender { get; }
        byte _patient_status { get; }

        byte _patient_fampos { get; }

        int _patient_addrid { get; }

        /// <summary>
        /// Birth dates and claim dates are DateTime values, which cannot be null, so an
        /// implementation must return some value even when a date is unknown.
        /// </summary>
        DateTime _patient_birthdate { get; }

        byte _patient_priminsrel { get; }
        byte _patient_secinsrel { get; }

        int _patient_priminsuredid { get; }

        int _address_addrid { get; }
        string _address_street1 { get; }
        string _address_street2 { get; }
        string _address_city { get; }
        string _address_state { get; }
        string _address_zipcode { get; }
        string _address_phone { get; }

        /// <summary>
        /// The claim header puts a primary set of ids (_claim_insiid, _claim_inspartyid,
        /// _claim_empid) beside a sec-prefixed set (_claim_secinsid, _claim_secinspartyid,
        /// _claim_secempid), so one object carries both coverages.
        /// </summary>
        int _claim_claimid { get; }
        int _claim_insiid { get; }
        int _claim_patid { get; }
        int _claim_inspartyid { get; }
        int _claim_empid { get; }
        int _claim_claiminfid { get; }
        string _claim_provid { get; }
        /// <summary>
        /// _claim_dateofclaim and _claim_date are two distinct DateTime members. The interface does
        /// not say how they relate.
        /// </summary>
        DateTime _claim_dateofclaim { get; }
        string _claim_idnum { get; }
        int _claim_secinspartyid { get; }
        int _claim_secinsid { get; }
        int _claim_secinsuredid { get; }
        int _claim_secempid { get; }
        byte _claim_secsignonfileflg { get; }
        string _claim_secidnum { get; }
        string _claim_renderprovid { get; }
        string _claim_payrscid { get; }
        string _claim_guid { get; }

        DateTime _claim_date { get; }

        /// <summary>
        /// This subscriber block is identical in names and types to IRallatoClaimSubscriberInfo.
        /// </summary>
        string _subscriber_lastname { get;}
        string _subscriber_firstname { get;}
        string _subscriber_mi { get; }
        string _subscriber_street1 { get; }
        string _subscriber_street2 { get; }
        string _subscriber_city { get; }
        string _subscriber_state { get; }
        string _subscriber_zipcode { get; }

        DateTime _subscriber_birthdate { get; }
        byte _subscriber_gender { get; }

        string _subscriber_ins_groupnum { get; }

        /// <summary>
        /// Billing provider fields are all strings, including npi, license and tin, so leading
        /// zeros are kept as the implementation returns them.
        /// </summary>
        string _billing_provider_id { get; }
        string _billing_provider_lastname { get; }
        string _billing_provider_firstname { get; }
        string _billing_provider_mi { get; }
        string _billing_provider_street1 { get; }
        string _billing_provider_street2 { get; }
        string _billing_provider_city { get; }
        string _billing_provider_state { get; }
        string _billing_provider_zipcode { get; }
        string _billing_provider_phone { get; }
        string _billing_provider_npi { get; }
        string _billing_provider_license { get; }
        string _billing_provider_tin { get; }
        string _billing_addtl_provider_id { get; }

        string _rendering_provider_id { get; }
        string _rendering_provider_lastname { get; }
        string _rendering_provider_firstname { get; }
        string _rendering_provider_mi { get; }
        string _rendering_provider_street1 { get; }
        string _rendering_provider_street2 { get; }
        string _rendering_provider_city { get; }
        string _rendering_provider_state { get; }
        string _rendering_provider_zipcode { get; }
        string _rendering_provider_phone { get; }
        string _rendering_provider_npi { get; }
        string _rendering_provider_license { get; }
        /// <summary>
        /// _rendering_specialty_code is a byte, while IRallatoProvider.Specialty_id is an int.
        /// </summary>
        byte _rendering_specialty_code { get; }
        string _rendering_addtl_provider_id { get; }

        /// <summary>
        /// This other-coverage block matches IRallatoClaimOtherCoverageInfo by name and type, apart
        /// from that interface's claim id and guid members.
        /// </summary>
        string _other_subscriber_lastname { get;}
        string _other_subscriber_firstname { get;}
        string _other_subscriber_mi { get; }

        DateTime _other_subscriber_birthdate { get; }
        byte _other_subscriber_gender { get; }

        string _other_ins_street1 { get; }
        string _other_ins_street2 { get; }
        string _other_ins_city { get; }
        string _other_ins_state { get; }
        string _other_ins_zipcode { get; }
        string _other_ins_groupnum { get; }

        /// <summary>
        /// The carrier, insured-party and employer blocks mirror IRallatoClaimInsCarrierInfo. Its
        /// _claim_idnum, _claim_inspartyid, _claim_empid and _claim_claimid appear earlier in this
        /// interface.
        /// </summary>
        int _inscarrier_insid { get;}
        string _inscarrier_insconame { get;}
        string _inscarrier_groupname { get;}
        string _inscarrier_street1 { get;}
        string _inscarrier_street2 { get;}
        string _inscarrier_city { get;}
        string _inscarrier_state { get;}
        string _inscarrier_zipcode { get;}
        string _inscarrier_phone { get;}
        string _inscarrier_phoneext { get;}
        string _inscarrier_groupnum { get;}
        string _inscarrier_payerid { get;}

        int _claim_insuredid { get;}
        byte _claim_sigonfile { get;}

        int _employer_empid { get;}
        string _employer_name { get;}
        string _employer_street1 { get;}
        string _employer_street2 { get;}
        string _employer_city { get;}
        string _employer_state { get;}
        string _employer_zipcode { get;}
        string _employer_phone { get;}

        int _claim_insid { get;}


        /// <summary>
        /// Procedure lines come as a List of IRallatoClaimProcedureInfo, one entry per line. The
        /// List type lets holders add or remove entries.
        /// </summary>
        List<IRallatoClaimProcedureInfo> _claim_procedures { get; }
    }
}
