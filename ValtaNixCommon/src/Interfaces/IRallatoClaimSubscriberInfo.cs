/*
 * Read-only subscriber name, address, birth date, gender and group number for one claim, looked up
 * by claim id or guid through IRallatoDataProvider. IRallatoClaims repeats the same subscriber
 * members.
 */
using System;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoClaimSubscriberInfo
    {
        int _claim_id { get; }
        string _claim_guid { get; }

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
    }
}
