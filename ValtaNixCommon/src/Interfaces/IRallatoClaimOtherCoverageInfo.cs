/*
 * Read-only claim view of the other subscriber and other insurance fields, found by claim id or
 * claim guid through IRallatoDataProvider.
 */
using System;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoClaimOtherCoverageInfo
    {
        int _claim_id { get; }
        string _claim_guid { get; }

        string _other_subscriber_lastname { get; }
        string _other_subscriber_firstname { get; }
        string _other_subscriber_mi { get; }

        /// <summary>
        /// DateTime is a value type, so an absent birth date cannot be returned as null.
        /// </summary>
        DateTime _other_subscriber_birthdate { get; }
        byte _other_subscriber_gender { get; }

        string _other_ins_street1 { get; }
        string _other_ins_street2 { get; }
        string _other_ins_city { get; }
        string _other_ins_state { get; }
        string _other_ins_zipcode { get; }
        string _other_ins_groupnum { get; }
    }
}
