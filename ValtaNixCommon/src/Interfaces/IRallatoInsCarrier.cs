/*
 * Read-only carrier record with a wider set of columns than IRallatoInsurance. Format and type
 * codes are bytes, limits and deductibles are decimals, and claim options are a single int.
 */
using System;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoInsCarrier
    {
        int inscarrier_insid { get;}
        int inscarrier_empid { get;}
        string inscarrier_insconame { get;}
        string inscarrier_groupname { get;}
        string inscarrier_street1 { get;}
        string inscarrier_city { get;}
        string inscarrier_country { get;}
        string inscarrier_phoneext { get;}
        string inscarrier_contact { get; }
        string inscarrier_initadacodechar { get;}
        string inscarrier_groupnum { get;}
        string inscarrier_unionnum { get;}

        /// <summary>
        /// The renewal month is a byte here and an Int16 in IRallatoInsurance.RenewalMonth.
        /// </summary>
        byte inscarrier_renewmon { get;}
        /// <summary>
        /// inscarrier_claimfmt, inscarrier_elecfmt, inscarrier_altproccodeid and
        /// inscarrier_feeschtype are bytes, so each holds 0 to 255, and the interface gives them no
        /// enum type.
        /// </summary>
        byte inscarrier_claimfmt { get;}
        byte inscarrier_elecfmt { get;}
        byte inscarrier_altproccodeid { get;}
        byte inscarrier_feeschtype { get;}

        DateTime inscarrier_lastupdate { get;}

        decimal inscarrier_maxcovperson { get;}
        decimal _maxcovfam { get;}

        int inscarrier_instableid { get;}
        /// <summary>
        /// inscarrier_timelimit, inscarrier_feesched and inscarrier_ucr are Int16, limited to
        /// -32768 through 32767.
        /// </summary>
        Int16 inscarrier_timelimit { get;}
        byte inscarrier_sourceofpayment { get; }
        byte inscarrier_xray { get; }
        byte inscarrier_inscov { get; }

        byte inscarrier_secinscov { get; }
        string inscarrier_state { get; }
        string inscarrier_zipcode { get; }
        string inscarrier_phone { get; }
        string inscarrier_street2 { get; }
        Int16 inscarrier_feesched { get; }
        byte inscarrier_instype { get; }
        string inscarrier_carrieridnum { get; }
        string inscarrier_secnum { get; }
        Int16 inscarrier_ucr { get; }
        string inscarrier_trojannum { get; }
        byte inscarrier_dentwellnessindex { get; }
        string inscarrier_payerid { get; }
        Byte inscarrier_insflag { get; }

        /// <summary>
        /// Nine deductible amounts form a grid of std, prv and other kinds. Each kind has a
        /// per-person value, a per-person value with the lt suffix, and a per-family value.
        /// </summary>
        decimal inscarrier_stddedperperson { get; }
        decimal inscarrier_prvdedperperson { get; }
        decimal inscarrier_otherdedperperson { get; }
        decimal inscarrier_stddedperpersonlt { get; }
        decimal inscarrier_prvdedperpersonlt { get; }
        decimal inscarrier_otherdedperpersonlt { get; }
        decimal inscarrier_stddedperfam { get; }
        decimal inscarrier_prvdedperfam { get; }
        decimal inscarrier_otherdedperfam { get; }

        byte inscarrier_claimtype { get;}
        string inscarrier_hmocode { get; }
        /// <summary>
        /// inscarrier_donotbillinsflag is a Boolean, while the flag-like
        /// inscarrier_donotincludegroupplannameflag and inscarrier_isrealtimeprovider are bytes.
        /// </summary>
        Boolean inscarrier_donotbillinsflag { get; }
        byte inscarrier_diagprint { get; }
        string inscarrier_nationalplanid { get; }
        byte inscarrier_donotincludegroupplannameflag { get; }
        byte inscarrier_isrealtimeprovider { get; }

        /// <summary>
        /// inscarrier_claimoptions is a plain int, and the interface defines no names for its
        /// values.
        /// </summary>
        int inscarrier_claimoptions { get; }
    }
}
