/*
 * Read-only summary row for a pending claim, returned by GetPendingClaimByID or
 * GetPendingClaimByGuid. It holds status, dates, carrier, patient and subscriber names, and billed
 * and estimated totals.
 */
using System;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoPendingClaims
    {
        DateTime modified_time_stamp { get; }
        int         claim_id                { get; }
        string      claim_guid              { get; }
        /// <summary>
        /// sent_claim_status is a byte with no enum type here. The five DateTime members below it
        /// cannot be null.
        /// </summary>
        byte        sent_claim_status       { get; }
        DateTime    claim_date_sent         { get; }
        DateTime    date_of_claim           { get; }
        DateTime    claim_tracer_date       { get; }
        DateTime    claim_onhold_date       { get; }
        DateTime    claim_resent_date       { get; }

        int     inscarrier_insid            { get; }
        string  inscarrier_insconame        { get;}
        string  inscarrier_groupname        { get;}
        string  inscarrier_phone            { get; }
        string  inscarrier_phoneext         { get;}
        string  inscarrier_groupnum         { get; }

        int     patient_patid               { get; }
        string  patient_lastname            { get;}
        string  patient_firstname           { get;}
        string  patient_mi                  { get; }
        DateTime patient_birthdate          { get; }

        string  subscriber_lastname         { get;}
        string  subscriber_firstname        { get;}
        string  subscriber_mi               { get; }

        byte    claim_signonfile            { get;}
        string  claim_idnum                 { get;}
        /// <summary>
        /// claim_ins_est and claim_total_billed are decimal, so an amount such as 125.50 keeps
        /// exact cents.
        /// </summary>
        decimal claim_ins_est               { get;}
        decimal claim_total_billed          { get;}
    }
}
