/*
 * Read-only record of one procedure line on a claim, joining procedure-log, procedure-code and
 * claim-form fields. IRallatoDataProvider returns these as a List per claim id or guid, and
 * IRallatoClaims exposes the same list as _claim_procedures.
 */
using System;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoClaimProcedureInfo
    {
        int _claim_id { get; }
        string _claim_guid { get; }
        int _fullproclog_patid { get; }
        byte _fullproclog_chartstatus { get; }
        DateTime _fullproclog_procdate { get; }
        int _fullproclog_proccodeid { get; }
        int _fullproclog_claimid { get; }
        int _fullproclog_preauthid { get; }
        byte _fullproclog_proclogclass { get; }
        byte _fullproclog_proclogorder { get; }
        string _fullproclog_provid { get; }
        /// <summary>
        /// _fullproclog_amt and _other_payment_amount are decimal, which keeps money values in base
        /// ten without binary rounding.
        /// </summary>
        decimal _fullproclog_amt { get; }
        DateTime _fullproclog_createdate { get; }
        byte _fullproclog_toothrangestart { get; }
        byte _fullproclog_toothrangeend { get; }
        /// <summary>
        /// _fullproclog_surfacestring is a byte array whose length the interface does not fix,
        /// unlike the single byte and Boolean surface members below it.
        /// </summary>
        Byte[] _fullproclog_surfacestring { get; }
        byte _fullproclog_surfm { get; }
        Boolean _fullproclog_surfo { get; }
        Boolean _fullproclog_surfd { get; }
        Boolean _fullproclog_surfl { get; }
        Boolean _fullproclog_surff { get; }
        Boolean _fullproclog_surf5 { get; }
        int _proccode_procodeid { get; }
        string _proccode_adacode { get; }
        string _proccode_descript { get; }
        byte _place_of_treatment { get; }
        string _other_place_of_treatment { get; }
        /// <summary>
        /// These counts are bytes, so each can only hold 0 to 255.
        /// </summary>
        byte _number_of_radiographs { get; }
        byte _number_of_oral_images { get; }
        byte _number_of_models { get; }
        byte _ortho { get; }
        DateTime _ortho_date { get; }
        byte _ortho_months_remaining { get; }
        byte _prosthesis_replacement { get; }
        string _prior_placement_date { get; }
        string _predetermination_number { get; }
        string _sec_predetermination_number { get; }
        string _claim_remarks { get; }
        Decimal _other_payment_amount { get; }
    }
}
