/*
 * Read-only set of the carrier, insurance-party and employer fields for one claim, as returned by
 * IRallatoDataProvider.GetClaimInsCarrierByClaimID. Every member is get-only.
 */
namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoClaimInsCarrierInfo
    {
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
        /// <summary>
        /// _claim_sigonfile is a byte rather than a bool, so it can hold values other than zero and
        /// one. The interface does not fix what those values mean.
        /// </summary>
        byte _claim_sigonfile { get;}
        string _claim_idnum { get;}

        int _employer_empid { get;}
        string _employer_name { get;}
        string _employer_street1 { get;}
        string _employer_street2 { get;}
        string _employer_city { get;}
        string _employer_state { get;}
        string _employer_zipcode { get;}
        string _employer_phone { get;}

        int _claim_insid { get;}
        int _claim_inspartyid { get;}
        int _claim_empid { get;}
        int _claim_claimid { get;}
    }
}
