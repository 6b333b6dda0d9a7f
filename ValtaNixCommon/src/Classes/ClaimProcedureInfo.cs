/*
 * Exposes one procedure line of a claim from a v_ClaimProcedureInfo row through
 * IRallatoClaimProcedureInfo. It covers the claim the line belongs to and the procedure log entry
 * with its date, amount, tooth range and surfaces. It also gives the procedure code and text and
 * claim-form details such as place of treatment, image counts, orthodontic and prosthesis data and
 * predetermination numbers. Each property reads its record field at call time with no conversion,
 * so dates, byte codes and strings reach the caller as stored.
 */
using System;
using ValtaNix.Common.Interfaces;
using Rallato.PORep.ViewBasedClasses;

namespace ValtaNix.Common.Classes
{
    class ClaimProcedureInfo : IRallatoClaimProcedureInfo
    {
        /// <summary>
        /// The only state; assigned by the constructor with no null check.
        /// </summary>
        private v_ClaimProcedureInfo _claimProcedureInfo;

        public ClaimProcedureInfo(v_ClaimProcedureInfo rec)
        {
            _claimProcedureInfo = rec;
        }

        #region IRallatoClaimProcedureInfo Members

        public int _claim_id
        {
            get { return _claimProcedureInfo.Claim_id; }
        }

        public string _claim_guid
        {
            get { return _claimProcedureInfo.Claim_guid; }
        }

        public int _fullproclog_patid
        {
            get { return _claimProcedureInfo.Fullproclog_patid; }
        }

        public byte _fullproclog_chartstatus
        {
            get { return _claimProcedureInfo.Fullproclog_chartstatus; }
        }

        public DateTime _fullproclog_procdate
        {
            get { return _claimProcedureInfo.Fullproclog_procdate; }
        }

        public int _fullproclog_proccodeid
        {
            get { return _claimProcedureInfo.Fullproclog_proccodeid; }
        }

        /// <summary>
        /// _fullproclog_claimid comes from the log entry while _claim_id comes from the claim
        /// columns; both are returned as stored and not compared.
        /// </summary>
        public int _fullproclog_claimid
        {
            get { return _claimProcedureInfo.Fullproclog_claimid; }
        }

        public int _fullproclog_preauthid
        {
            get { return _claimProcedureInfo.Fullproclog_preauthid; }
        }

        public byte _fullproclog_proclogclass
        {
            get { return _claimProcedureInfo.Fullproclog_proclogclass; }
        }

        public byte _fullproclog_proclogorder
        {
            get { return _claimProcedureInfo.Fullproclog_proclogorder; }
        }

        public string _fullproclog_provid
        {
            get { return _claimProcedureInfo.Fullproclog_provid; }
        }

        public decimal _fullproclog_amt
        {
            get { return _claimProcedureInfo.Fullproclog_amt; }
        }

        public DateTime _fullproclog_createdate
        {
            get { return _claimProcedureInfo.Fullproclog_createdate; }
        }

        /// <summary>
        /// Start and end are independent bytes; no ordering between them is enforced here.
        /// </summary>
        public byte _fullproclog_toothrangestart
        {
            get { return _claimProcedureInfo.Fullproclog_toothrangestart; }
        }

        public byte _fullproclog_toothrangeend
        {
            get { return _claimProcedureInfo.Fullproclog_toothrangeend; }
        }

        /// <summary>
        /// Returns whatever array the record exposes for the surface string, alongside the
        /// individual surface members below.
        /// </summary>
        public byte[] _fullproclog_surfacestring
        {
            get { return _claimProcedureInfo.Fullproclog_surfacestring; }
        }

        public byte _fullproclog_surfm
        {
            get { return _claimProcedureInfo.Fullproclog_surfm; }
        }

        /// <summary>
        /// Each surface member returns its own record field directly; none is derived from the
        /// surface string.
        /// </summary>
        public bool _fullproclog_surfo
        {
            get { return _claimProcedureInfo.Fullproclog_surfo; }
        }

        public bool _fullproclog_surfd
        {
            get { return _claimProcedureInfo.Fullproclog_surfd; }
        }

        public bool _fullproclog_surfl
        {
            get { return _claimProcedureInfo.Fullproclog_surfl; }
        }

        public bool _fullproclog_surff
        {
            get { return _claimProcedureInfo.Fullproclog_surff; }
        }

        public bool _fullproclog_surf5
        {
            get { return _claimProcedureInfo.Fullproclog_surf5; }
        }

        public int _proccode_procodeid
        {
            get { return _claimProcedureInfo.Fullproclog_proccodeid; }
        }

        public string _proccode_adacode
        {
            get { return _claimProcedureInfo.Proccode_adacode; }
        }

        public string _proccode_descript
        {
            get { return _claimProcedureInfo.Proccode_descript; }
        }

        public Byte _place_of_treatment
        {
            get { return _claimProcedureInfo.Place_of_treatment; }
        }

        public string _other_place_of_treatment
        {
            get { return _claimProcedureInfo.Other_place_of_treatment; }
        }

        public Byte _number_of_radiographs
        {
            get { return _claimProcedureInfo.Number_of_radiographs; }
        }

        public Byte _number_of_oral_images
        {
            get { return _claimProcedureInfo.Number_of_oral_images; }
        }

        public Byte _number_of_models
        {
            get { return _claimProcedureInfo.Number_of_models; }
        }

        public Byte _ortho
        {
            get { return _claimProcedureInfo.Ortho; }
        }

        /// <summary>
        /// The ortho date is a DateTime, whereas _prior_placement_date below is a string returned
        /// without parsing.
        /// </summary>
        public DateTime _ortho_date
        {
            get { return _claimProcedureInfo.Ortho_date; }
        }

        /// <summary>
        /// Remaining months is a byte, so the value can only range from 0 to 255.
        /// </summary>
        public Byte _ortho_months_remaining
        {
            get { return _claimProcedureInfo.Ortho_months_remaining; }
        }

        public Byte _prosthesis_replacement
        {
            get { return _claimProcedureInfo.Prosthesis_replacement; }
        }

        public string _prior_placement_date
        {
            get { return _claimProcedureInfo.Prior_placement_date; }
        }

        /// <summary>
        /// Primary and secondary predetermination numbers are separate strings; an empty secondary
        /// value is not replaced by the primary one.
        /// </summary>
        public string _predetermination_number
        {
            get { return _claimProcedureInfo.Predetermination_number; }
        }

        public string _sec_predetermination_number
        {
            get { return _claimProcedureInfo.Sec_predetermination_number; }
        }

        public string _claim_remarks
        {
            get { return _claimProcedureInfo.Claim_remarks; }
        }

        /// <summary>
        /// The other-payment amount is returned as stored; nothing here adds it to or compares it
        /// with _fullproclog_amt.
        /// </summary>
        public decimal _other_payment_amount
        {
            get { return _claimProcedureInfo.Other_payment_amount; }
        }

        #endregion
    }
}
