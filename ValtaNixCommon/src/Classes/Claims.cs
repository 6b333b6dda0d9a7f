/*
 * Presents one claim through IRallatoClaims by reading patient, address and claim fields straight
 * from the stored record, and by fetching five further groups only when first read: subscriber,
 * billing and rendering provider, other coverage, carrier with employer, and procedure lines. Each
 * group's getters test that group's flag, call its private loader, then set the flag. Every loader
 * first calls ConnectionOpenCheck, so one Manager-created Connection is built on the first group
 * load and then shared. The subscriber, provider and other-coverage lookups are keyed by the claim
 * guid, while the carrier and procedure lookups use the claim id. Nothing resets the flags, fields
 * or connection, so a group that loads successfully is kept for the life of the instance.
 */
using System;
using System.Data.SqlClient;
using System.Collections.Generic;
using Rallato.Common;
using Rallato.Persist;
using Rallato.Persist.Core;
using Rallato.PORep.ViewBasedClasses;
using ValtaNix.Common.Interfaces;

namespace ValtaNix.Common.Classes
{
    /// <summary>
    /// Read-only view of one claim. Fields from the claim record are passed through as they are.
    /// Each other group of fields is fetched by its own loader, at most once after that loader
    /// succeeds, on the first read of any property in the group.
    /// </summary>
    class Claims : IRallatoClaims
    {
        /// <summary>
        /// The record passed to the constructor. Every pass-through property reads it on each
        /// access, so a null rec fails only when one of them is read.
        /// </summary>
        private v_Claim _claims;
        /// <summary>
        /// Holds the Manager that produced _connection. It stays null until the first group load
        /// and is set only in ConnectionOpenCheck. Its only use in this class is the
        /// CreateConnection call made right after it is constructed.
        /// </summary>
        Manager man;
        /// <summary>
        /// Null after construction. ConnectionOpenCheck sets it and nothing in this class clears
        /// it. Whichever group is read first creates it, and every later loader on this instance
        /// gets the same Connection object.
        /// </summary>
        Connection _connection;

        /// <summary>
        /// No database work happens here. Queries run only when a lazily loaded group is first
        /// read.
        /// </summary>
        public Claims(v_Claim rec)
        {
            // Only the reference is stored. The getters read through it on each access rather than
            // copying, so they return whatever the record's properties hold at the moment of the
            // read.
            this._claims = rec;
        }

        /// <summary>
        /// Pass-through properties read the claim record directly and never touch the database.
        /// </summary>
        public int _patient_patid { get { return _claims.Patient_patid; } }
        /// <summary>
        /// String pass-throughs return exactly what the record holds, including null if the record
        /// holds null. Unlike the lazily loaded groups, they have no string.Empty default of their
        /// own.
        /// </summary>
        public string _patient_lastname { get { return _claims.Patient_lastname; } }
        public string _patient_firstname { get { return _claims.Patient_firstname; } }
        public string _patient_mi { get { return _claims.Patient_mi; } }
        public string _patient_ssn { get { return _claims.Patient_ssn; } }
        /// <summary>
        /// Byte codes such as gender, status and family position are returned as raw bytes. No
        /// getter here maps them to text or checks their range.
        /// </summary>
        public byte _patient_gender { get { return _claims.Patient_gender; } }
        public byte _patient_status { get { return _claims.Patient_status; } }
        public byte _patient_fampos { get { return _claims.Patient_fampos; } }
        public int _patient_addrid { get { return _claims.Patient_addrid; } }
        /// <summary>
        /// Comes straight from the record with no adjustment. Unlike _subscriber_birthdate, it
        /// never depends on a load and never triggers one.
        /// </summary>
        public DateTime _patient_birthdate { get { return _claims.Patient_birthdate; } }
        public byte _patient_priminsrel { get { return _claims.Patient_priminsrel; } }
        public byte _patient_secinsrel { get { return _claims.Patient_secinsrel; } }
        public int _patient_priminsuredid { get { return _claims.Patient_priminsuredid; } }
        /// <summary>
        /// This is the record's own address id, returned separately from _patient_addrid. The class
        /// does not compare the two or use either one as a lookup key.
        /// </summary>
        public int _address_addrid { get { return _claims.Address_addrid; } }
        public string _address_street1 { get { return _claims.Address_street1; } }
        public string _address_street2 { get { return _claims.Address_street2; } }
        public string _address_city { get { return _claims.Address_city; } }
        public string _address_state { get { return _claims.Address_state; } }
        public string _address_zipcode { get { return _claims.Address_zipcode; } }
        public string _address_phone { get { return _claims.Address_phone; } }
        /// <summary>
        /// This id is the key for the carrier lookup and the procedure query.
        /// </summary>
        public int _claim_claimid { get { return _claims.Claim_claimid; } }
        /// <summary>
        /// These id properties are only passed through. None of them is a key for any loader here,
        /// because the loaders use only _claim_claimid and _claim_guid.
        /// </summary>
        public int _claim_insiid { get { return _claims.Claim_insiid; } }
        public int _claim_patid { get { return _claims.Claim_patid; } }
        public int _claim_inspartyid { get { return _claims.Claim_inspartyid; } }
        public int _claim_empid { get { return _claims.Claim_empid; } }
        public int _claim_claiminfid { get { return _claims.Claim_claiminfid; } }
        /// <summary>
        /// _claim_provid and _claim_renderprovid are read from the claim record without loading the
        /// provider group. The provider lookup does not use them, since it is keyed by the guid.
        /// </summary>
        public string _claim_provid { get { return _claims.Claim_provid; } }
        public DateTime _claim_dateofclaim { get { return _claims.Claim_dateofclaim; } }
        public string _claim_idnum { get { return _claims.Claim_idnum; } }
        /// <summary>
        /// The sec-prefixed properties are read from this claim record, not from the other-coverage
        /// lookup. They are therefore available with no query, even when the other-coverage group
        /// has never been loaded.
        /// </summary>
        public int _claim_secinspartyid { get { return _claims.Claim_secinspartyid; } }
        public int _claim_secinsid { get { return _claims.Claim_secinsid; } }
        public int _claim_secinsuredid { get { return _claims.Claim_secinsuredid; } }
        public int _claim_secempid { get { return _claims.Claim_secempid; } }
        public byte _claim_secsignonfileflg { get { return _claims.Claim_secsignonfileflg; } }
        public string _claim_secidnum { get { return _claims.Claim_secidnum; } }
        public string _claim_renderprovid { get { return _claims.Claim_renderprovid; } }
        public string _claim_payrscid { get { return _claims.Claim_payrscid; } }
        /// <summary>
        /// This guid is the key for the subscriber, provider and other-coverage lookups.
        /// </summary>
        public string _claim_guid { get { return _claims.Claim_guid; } }
        /// <summary>
        /// _claim_date and _claim_dateofclaim are separate record fields, each returned as read.
        /// This is the last pass-through property; every property below goes through a per-group
        /// load flag.
        /// </summary>
        public DateTime _claim_date { get { return _claims.Claim_date; } }

        //--- Subscriber Information ---//
        #region Subscriber Information

        private bool isSubscriberInfoLoaded = false;
        /// <summary>
        /// Every subscriber getter repeats the same check-load-flag pattern. The flag is set only
        /// after LoadSubscriberInfo returns, so a new getter in this group must follow the same
        /// order to share the single load.
        /// </summary>
        public string _subscriber_lastname { get { if (!isSubscriberInfoLoaded) { LoadSubscriberInfo(); isSubscriberInfoLoaded = true; } return this.Subscriber_Lastname; } }
        public string _subscriber_firstname { get { if (!isSubscriberInfoLoaded) { LoadSubscriberInfo(); isSubscriberInfoLoaded = true; } return this.Subscriber_Firstname; } }
        public string _subscriber_mi { get { if (!isSubscriberInfoLoaded) { LoadSubscriberInfo(); isSubscriberInfoLoaded = true; } return this.Subscriber_MI; } }
        public string _subscriber_street1 { get { if (!isSubscriberInfoLoaded) { LoadSubscriberInfo(); isSubscriberInfoLoaded = true; } return this.Subscriber_Street1; } }
        public string _subscriber_street2 { get { if (!isSubscriberInfoLoaded) { LoadSubscriberInfo(); isSubscriberInfoLoaded = true; } return this.Subscriber_Street2; } }
        /// <summary>
        /// Example: on a new instance, reading _subscriber_city first runs one load that fills all
        /// eleven subscriber fields and then sets the flag. A later read of _subscriber_firstname
        /// finds the flag true and returns its field with no query.
        /// </summary>
        public string _subscriber_city { get { if (!isSubscriberInfoLoaded) { LoadSubscriberInfo(); isSubscriberInfoLoaded = true; } return this.Subscriber_City; } }
        public string _subscriber_state { get { if (!isSubscriberInfoLoaded) { LoadSubscriberInfo(); isSubscriberInfoLoaded = true; } return this.Subscriber_State; } }
        public string _subscriber_zipcode { get { if (!isSubscriberInfoLoaded) { LoadSubscriberInfo(); isSubscriberInfoLoaded = true; } return this.Subscriber_Zipcode; } }
        /// <summary>
        /// The getter runs the load before returning, so a caller reading through this property
        /// sees the birthdate only after LoadSubscriberInfo has completed on this instance.
        /// </summary>
        public DateTime _subscriber_birthdate { get { if (!isSubscriberInfoLoaded) { LoadSubscriberInfo(); isSubscriberInfoLoaded = true; } return this.Subscriber_Birthdate; } }
        /// <summary>
        /// This reads 0 both before a load and when the loaded row holds 0. A returned 0 therefore
        /// does not show whether the stored value was a real code.
        /// </summary>
        public byte _subscriber_gender { get { if (!isSubscriberInfoLoaded) { LoadSubscriberInfo(); isSubscriberInfoLoaded = true; } return this.Subscriber_Gender; } }
        public string _subscriber_ins_groupnum { get { if (!isSubscriberInfoLoaded) { LoadSubscriberInfo(); isSubscriberInfoLoaded = true; } return this.Subscriber_Ins_Groupnum; } }

        /// <summary>
        /// Copies the subscriber row for this claim's guid into the backing fields below.
        /// </summary>
        private void LoadSubscriberInfo()
        {
            // If subscriber data is the first group read, this call creates the Manager and
            // Connection. If another group loaded earlier, it finds the connection already set and
            // returns at once.
            this.ConnectionOpenCheck();
            // ConnectionOpenCheck above runs first, so _connection is non-null by the time it
            // is passed here. If the lookup throws, the exception reaches the caller and the getter
            // does not set isSubscriberInfoLoaded, so a later read tries the lookup again.
            v_ClaimSubscriberInfo rec = v_ClaimSubscriberInfo.DDP_GetClaimSubscriberInfoByGuid(this._claim_guid, this._connection);

            // Fields are copied one at a time. If any copy throws, the earlier fields keep their
            // new values and the flag stays false, and the retry on the next read assigns all of
            // them again.
            this.Subscriber_Lastname = rec.Subscriber_lastname;
            this.Subscriber_Firstname = rec.Subscriber_firstname;
            this.Subscriber_MI = rec.Subscriber_mi;
            this.Subscriber_Street1 = rec.Subscriber_street1;
            this.Subscriber_Street2 = rec.Subscriber_street2;
            this.Subscriber_City = rec.Subscriber_city;
            this.Subscriber_State = rec.Subscriber_state;
            this.Subscriber_Zipcode = rec.Subscriber_zipcode;
            this.Subscriber_Birthdate = rec.Subscriber_birthdate;
            this.Subscriber_Gender = rec.Subscriber_gender;
            // This is the last copy. The flag can become true only after this method returns, so
            // it is never true while the subscriber fields are only partly copied.
            this.Subscriber_Ins_Groupnum = rec.Subscriber_ins_groupnum;
        }

        /// <summary>
        /// These start as string.Empty, so they hold empty strings rather than null until a
        /// subscriber load assigns them.
        /// </summary>
        string Subscriber_Lastname = string.Empty;
        string Subscriber_Firstname = string.Empty;
        string Subscriber_MI = string.Empty;
        string Subscriber_Street1 = string.Empty;
        string Subscriber_Street2 = string.Empty;
        string Subscriber_City = string.Empty;
        string Subscriber_State = string.Empty;
        string Subscriber_Zipcode = string.Empty;
        /// <summary>
        /// DateTime and byte fields have no initializer, so they stay at DateTime.MinValue and 0
        /// until a load assigns them.
        /// </summary>
        DateTime Subscriber_Birthdate;
        byte Subscriber_Gender;
        /// <summary>
        /// This field is part of the same subscriber set even though it sits after the DateTime and
        /// byte fields. LoadSubscriberInfo assigns it last.
        /// </summary>
        string Subscriber_Ins_Groupnum = string.Empty;

        #endregion

        //--- Provider Information ---//
        #region Provider Information

        private bool isProviderInfoLoaded = false;
        /// <summary>
        /// The flag is set only after LoadProviderInfo returns normally. If the lookup throws, the
        /// exception reaches the caller and the next provider read tries again.
        /// </summary>
        public string _billing_provider_id { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Billing_Provider_ID; } }
        /// <summary>
        /// Reading any one of the 28 provider properties, billing or rendering, loads all of them.
        /// For example, reading only _rendering_provider_npi still fills the 14 billing fields.
        /// </summary>
        public string _billing_provider_lastname { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Billing_Provider_Lastname; } }
        public string _billing_provider_firstname { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Billing_Provider_Firstname; } }
        public string _billing_provider_mi { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Billing_Provider_MI; } }
        public string _billing_provider_street1 { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Billing_Provider_Street1; } }
        public string _billing_provider_street2 { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Billing_Provider_Street2; } }
        public string _billing_provider_city { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Billing_Provider_City; } }
        public string _billing_provider_state { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Billing_Provider_State; } }
        public string _billing_provider_zipcode { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Billing_Provider_Zipcode; } }
        public string _billing_provider_phone { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Billing_Provider_Phone; } }
        public string _billing_provider_npi { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Billing_Provider_Npi; } }
        /// <summary>
        /// This getter writes the test as !isProviderInfoLoaded, while its neighbours compare with
        /// false. Both forms behave the same.
        /// </summary>
        public string _billing_provider_license { get { if (!isProviderInfoLoaded) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Billing_Provider_License; } }
        public string _billing_provider_tin { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Billing_Provider_Tin; } }
        public string _billing_addtl_provider_id { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Billing_addtl_Provider_ID; } }
        /// <summary>
        /// Rendering properties share isProviderInfoLoaded with the billing properties. A rendering
        /// read that follows any billing read therefore returns without a query.
        /// </summary>
        public string _rendering_provider_id { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Rendering_Provider_ID; } }
        public string _rendering_provider_lastname { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Rendering_Provider_Lastname; } }
        public string _rendering_provider_firstname { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Rendering_Provider_Firstname; } }
        public string _rendering_provider_mi { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Rendering_Provider_MI; } }
        public string _rendering_provider_street1 { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Rendering_Provider_Street1; } }
        public string _rendering_provider_street2 { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Rendering_Provider_Street2; } }
        public string _rendering_provider_city { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Rendering_Provider_City; } }
        public string _rendering_provider_state { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Rendering_Provider_State; } }
        public string _rendering_provider_zipcode { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Rendering_Provider_Zipcode; } }
        public string _rendering_provider_phone { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Rendering_Provider_Phone; } }
        public string _rendering_provider_npi { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Rendering_Provider_Npi; } }
        public string _rendering_provider_license { get { if (!isProviderInfoLoaded) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Rendering_Provider_License; } }
        public byte _rendering_specialty_code { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Rendering_Specialty_Code; } }
        public string _rendering_addtl_provider_id { get { if (isProviderInfoLoaded == false) { LoadProviderInfo(); isProviderInfoLoaded = true; } return this.Rendering_addtl_Provider_id; } }

        /// <summary>
        /// Copies one combined billing and rendering provider row for this claim's guid. Both
        /// provider sets come from the same query.
        /// </summary>
        private void LoadProviderInfo()
        {
            // This runs on every provider load. When another group already created the connection,
            // it costs only a null test.
            this.ConnectionOpenCheck();
            // All 28 assignments below start only after this lookup returns. A lookup that throws
            // therefore leaves every provider field unchanged.
            v_ClaimBillingRenderInfo recClaimBRInfo = v_ClaimBillingRenderInfo.DDP_GetClaimBillingRenderInfoByGuid(this._claim_guid, this._connection);
            this.Billing_Provider_ID = recClaimBRInfo.Billing_provider_id;
            this.Billing_Provider_Lastname = recClaimBRInfo.Billing_provider_lastname;
            this.Billing_Provider_Firstname = recClaimBRInfo.Billing_provider_firstname;
            this.Billing_Provider_MI = recClaimBRInfo.Billing_provider_mi;
            this.Billing_Provider_Street1 = recClaimBRInfo.Billing_provider_street1;
            this.Billing_Provider_Street2 = recClaimBRInfo.Billing_provider_street2;
            this.Billing_Provider_City = recClaimBRInfo.Billing_provider_city;
            this.Billing_Provider_State = recClaimBRInfo.Billing_provider_state;
            this.Billing_Provider_Zipcode = recClaimBRInfo.Billing_provider_zipcode;
            this.Billing_Provider_Phone = recClaimBRInfo.Billing_provider_phone;
            this.Billing_Provider_Npi = recClaimBRInfo.Billing_provider_npi;
            this.Billing_Provider_License = recClaimBRInfo.Billing_provider_license;
            this.Billing_Provider_Tin = recClaimBRInfo.Billing_provider_tin;
            this.Billing_addtl_Provider_ID = recClaimBRInfo.Billing_addtl_provider_id;
            // Rendering values start here. They come from the same record object as the billing
            // values above, so within one completed load both sets belong to one lookup.
            this.Rendering_Provider_ID = recClaimBRInfo.Rendering_provider_id;
            this.Rendering_Provider_Lastname = recClaimBRInfo.Rendering_provider_lastname;
            this.Rendering_Provider_Firstname = recClaimBRInfo.Rendering_provider_firstname;
            this.Rendering_Provider_MI = recClaimBRInfo.Rendering_provider_mi;
            this.Rendering_Provider_Street1 = recClaimBRInfo.Rendering_provider_street1;
            this.Rendering_Provider_Street2 = recClaimBRInfo.Rendering_provider_street2;
            this.Rendering_Provider_City = recClaimBRInfo.Rendering_provider_city;
            this.Rendering_Provider_State = recClaimBRInfo.Rendering_provider_state;
            this.Rendering_Provider_Zipcode = recClaimBRInfo.Rendering_provider_zipcode;
            this.Rendering_Provider_Phone = recClaimBRInfo.Rendering_provider_phone;
            this.Rendering_Provider_Npi = recClaimBRInfo.Rendering_provider_npi;
            this.Rendering_Provider_License = recClaimBRInfo.Rendering_provider_license;
            this.Rendering_Specialty_Code = recClaimBRInfo.Rendering_specialty_code;
            this.Rendering_addtl_Provider_id = recClaimBRInfo.Rendering_addtl_provider_id;
        }

        /// <summary>
        /// The initial values are returned only if no load has assigned them.
        /// </summary>
        string Billing_Provider_ID = string.Empty;
        string Billing_Provider_Lastname = string.Empty;
        string Billing_Provider_Firstname = string.Empty;
        string Billing_Provider_MI = string.Empty;
        string Billing_Provider_Street1 = string.Empty;
        string Billing_Provider_Street2 = string.Empty;
        string Billing_Provider_City = string.Empty;
        string Billing_Provider_State = string.Empty;
        string Billing_Provider_Zipcode = string.Empty;
        string Billing_Provider_Phone = string.Empty;
        string Billing_Provider_Npi = string.Empty;
        string Billing_Provider_License = string.Empty;
        string Billing_Provider_Tin = string.Empty;
        string Billing_addtl_Provider_ID = string.Empty;
        string Rendering_Provider_ID = string.Empty;
        string Rendering_Provider_Lastname = string.Empty;
        string Rendering_Provider_Firstname = string.Empty;
        string Rendering_Provider_MI = string.Empty;
        string Rendering_Provider_Street1 = string.Empty;
        string Rendering_Provider_Street2 = string.Empty;
        string Rendering_Provider_City = string.Empty;
        string Rendering_Provider_State = string.Empty;
        string Rendering_Provider_Zipcode = string.Empty;
        string Rendering_Provider_Phone = string.Empty;
        string Rendering_Provider_Npi = string.Empty;
        string Rendering_Provider_License = string.Empty;
        /// <summary>
        /// This is the only non-string field in the provider group. It has no initializer, so it
        /// holds 0 until LoadProviderInfo assigns it.
        /// </summary>
        byte Rendering_Specialty_Code;
        string Rendering_addtl_Provider_id = string.Empty;
        #endregion

        //--- Other Coverage Information ---//
        #region Other Coverage Information

        private bool isOtherSubscriberInfoLoaded = false;
        /// <summary>
        /// Same pattern as the provider group: an exception from LoadOtherCoverageInfo leaves the
        /// flag false, so a later read retries the lookup.
        /// </summary>
        public string _other_subscriber_lastname { get { if (isOtherSubscriberInfoLoaded == false) { LoadOtherCoverageInfo(); isOtherSubscriberInfoLoaded = true; } return this.Other_subscriber_lastname; } }
        /// <summary>
        /// This group has its own flag, separate from the subscriber flag, even though both lookups
        /// use the claim guid. Loading one group does not load the other.
        /// </summary>
        public string _other_subscriber_firstname { get { if (isOtherSubscriberInfoLoaded == false) { LoadOtherCoverageInfo(); isOtherSubscriberInfoLoaded = true; } return this.Other_subscriber_firstname; } }
        public string _other_subscriber_mi { get { if (isOtherSubscriberInfoLoaded == false) { LoadOtherCoverageInfo(); isOtherSubscriberInfoLoaded = true; } return this.Other_subscriber_mi; } }
        public DateTime _other_subscriber_birthdate { get { if (isOtherSubscriberInfoLoaded == false) { LoadOtherCoverageInfo(); isOtherSubscriberInfoLoaded = true; } return this.Other_subscriber_birthdate; } }
        public byte _other_subscriber_gender { get { if (isOtherSubscriberInfoLoaded == false) { LoadOtherCoverageInfo(); isOtherSubscriberInfoLoaded = true; } return this.Other_subscriber_gender; } }
        /// <summary>
        /// The Other_ins_ address fields come from the same record and the same load as the
        /// other-subscriber name and birth fields above.
        /// </summary>
        public string _other_ins_street1 { get { if (isOtherSubscriberInfoLoaded == false) { LoadOtherCoverageInfo(); isOtherSubscriberInfoLoaded = true; } return this.Other_ins_street1; } }
        public string _other_ins_street2 { get { if (isOtherSubscriberInfoLoaded == false) { LoadOtherCoverageInfo(); isOtherSubscriberInfoLoaded = true; } return this.Other_ins_street2; } }
        public string _other_ins_city { get { if (isOtherSubscriberInfoLoaded == false) { LoadOtherCoverageInfo(); isOtherSubscriberInfoLoaded = true; } return this.Other_ins_city; } }
        public string _other_ins_state { get { if (isOtherSubscriberInfoLoaded == false) { LoadOtherCoverageInfo(); isOtherSubscriberInfoLoaded = true; } return this.Other_ins_state; } }
        public string _other_ins_zipcode { get { if (isOtherSubscriberInfoLoaded == false) { LoadOtherCoverageInfo(); isOtherSubscriberInfoLoaded = true; } return this.Other_ins_zipcode; } }
        /// <summary>
        /// This is separate from _subscriber_ins_groupnum and _inscarrier_groupnum. Each of the
        /// three comes from a different loader, and none falls back to another when it is empty.
        /// </summary>
        public string _other_ins_groupnum { get { if (isOtherSubscriberInfoLoaded == false) { LoadOtherCoverageInfo(); isOtherSubscriberInfoLoaded = true; } return this.Other_ins_groupnum; } }

        /// <summary>
        /// Copies the other-coverage row for this claim's guid into the fields below.
        /// </summary>
        private void LoadOtherCoverageInfo()
        {
            this.ConnectionOpenCheck();
            // _claim_guid reads the claim record. A null record passed to the constructor
            // therefore fails here, after the connection check but before the lookup itself runs.
            v_ClaimOtherCoverageInfo recClaimOtherInfo = v_ClaimOtherCoverageInfo.DDP_GetClaimOtherCoverageInfoByGuid(this._claim_guid, this._connection);
            this.Other_subscriber_lastname = recClaimOtherInfo.Other_subscriber_lastname;
            this.Other_subscriber_firstname = recClaimOtherInfo.Other_subscriber_firstname;
            this.Other_subscriber_mi = recClaimOtherInfo.Other_subscriber_mi;
            this.Other_subscriber_birthdate = recClaimOtherInfo.Other_subscriber_birthdate;
            this.Other_subscriber_gender = recClaimOtherInfo.Other_subscriber_gender;
            this.Other_ins_street1 = recClaimOtherInfo.Other_ins_street1;
            this.Other_ins_street2 = recClaimOtherInfo.Other_ins_street2;
            this.Other_ins_city = recClaimOtherInfo.Other_ins_city;
            this.Other_ins_state = recClaimOtherInfo.Other_ins_state;
            this.Other_ins_zipcode = recClaimOtherInfo.Other_ins_zipcode;
            this.Other_ins_groupnum = recClaimOtherInfo.Other_ins_groupnum;
        }

        string Other_subscriber_lastname = string.Empty;
        string Other_subscriber_firstname = string.Empty;
        string Other_subscriber_mi = string.Empty;
        /// <summary>
        /// Stays at DateTime.MinValue until LoadOtherCoverageInfo assigns it.
        /// </summary>
        DateTime Other_subscriber_birthdate;
        /// <summary>
        /// This byte field has no initializer, so it holds 0 until LoadOtherCoverageInfo assigns
        /// it.
        /// </summary>
        byte Other_subscriber_gender;
        string Other_ins_street1 = string.Empty;
        string Other_ins_street2 = string.Empty;
        string Other_ins_city = string.Empty;
        string Other_ins_state = string.Empty;
        string Other_ins_zipcode = string.Empty;
        string Other_ins_groupnum = string.Empty;

        #endregion

        //--- Ins Carrier Info ---//
        #region Ins Carrier Information

        private bool isClaimInsCarrierInfoLoaded = false;
        /// <summary>
        /// All carrier, employer and claim-insurance properties in this region share one flag and
        /// one LoadInsCarrierInfo call.
        /// </summary>
        public int _inscarrier_insid { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Inscarrier_insid; } }
        /// <summary>
        /// For example, reading _employer_name alone also fills the twelve carrier fields and the
        /// three claim-insurance values. The whole group is 23 properties backed by 23 fields.
        /// </summary>
        public string _inscarrier_insconame { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Inscarrier_insconame; } }
        public string _inscarrier_groupname { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Inscarrier_groupname; } }
        public string _inscarrier_street1 { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Inscarrier_street1; } }
        public string _inscarrier_street2 { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Inscarrier_street2; } }
        public string _inscarrier_city { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Inscarrier_city; } }
        public string _inscarrier_state { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Inscarrier_state; } }
        public string _inscarrier_zipcode { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Inscarrier_zipcode; } }
        public string _inscarrier_phone { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Inscarrier_phone; } }
        public string _inscarrier_phoneext { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Inscarrier_phoneext; } }
        public string _inscarrier_groupnum { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Inscarrier_groupnum; } }
        public string _inscarrier_payerid { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Inscarrier_payerid; } }
        /// <summary>
        /// _claim_insuredid, _claim_sigonfile and _claim_insid come from the carrier record, not
        /// from the claim record behind the pass-through properties, and so they need the load.
        /// </summary>
        public int _claim_insuredid { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Claim_insuredid; } }
        public byte _claim_sigonfile { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Claim_sigonfile; } }
        /// <summary>
        /// This value comes from the carrier record and is independent of the pass-through
        /// _claim_empid. The class does not compare the two.
        /// </summary>
        public int _employer_empid { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Employer_empid; } }
        public string _employer_name { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Employer_name; } }
        public string _employer_street1 { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Employer_street1; } }
        public string _employer_street2 { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Employer_street2; } }
        public string _employer_city { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Employer_city; } }
        public string _employer_state { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Employer_state; } }
        public string _employer_zipcode { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Employer_zipcode; } }
        public string _employer_phone { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Employer_phone; } }
        public int _claim_insid { get { if (isClaimInsCarrierInfoLoaded == false) { LoadInsCarrierInfo(); isClaimInsCarrierInfoLoaded = true; } return this.Claim_insid; } }

        /// <summary>
        /// Fills the carrier, employer and claim-insurance fields from one record keyed by the
        /// claim id.
        /// </summary>
        private void LoadInsCarrierInfo()
        {
            // This keeps the same order as the other loaders: the connection check first, then the
            // lookup, then the field copies.
            this.ConnectionOpenCheck();
            // Looked up by the claim id. The other loaders look up by the claim guid.
            DDP_ClaimInsCarrier recCarrier = DDP_ClaimInsCarrier.DDP_GetClaimInsCarrierByID(this._claim_claimid);

            // All 23 assignments come after the lookup returns. A lookup that throws leaves every
            // carrier, employer and claim-insurance field as it was.
            this.Inscarrier_insid = recCarrier.Inscarrier_insid;
            this.Inscarrier_insconame = recCarrier.Inscarrier_insconame;
            this.Inscarrier_groupname = recCarrier.Inscarrier_groupname;
            this.Inscarrier_street1 = recCarrier.Inscarrier_street1;
            this.Inscarrier_street2 = recCarrier.Inscarrier_street2;
            this.Inscarrier_city = recCarrier.Inscarrier_city;
            this.Inscarrier_state = recCarrier.Inscarrier_state;
            this.Inscarrier_zipcode = recCarrier.Inscarrier_zipcode;
            this.Inscarrier_phone = recCarrier.Inscarrier_phone;
            this.Inscarrier_phoneext = recCarrier.Inscarrier_phoneext;
            this.Inscarrier_groupnum = recCarrier.Inscarrier_groupnum;
            this.Inscarrier_payerid = recCarrier.Inscarrier_payerid;
            this.Claim_insuredid = recCarrier.Claim_insuredid;
            this.Claim_sigonfile = recCarrier.Claim_sigonfile;
            this.Claim_insid = recCarrier.Claim_insid;
            this.Employer_empid = recCarrier.Employer_empid;
            this.Employer_name = recCarrier.Employer_name;
            this.Employer_street1 = recCarrier.Employer_street1;
            this.Employer_street2 = recCarrier.Employer_street2;
            this.Employer_city = recCarrier.Employer_city;
            this.Employer_state = recCarrier.Employer_state;
            this.Employer_zipcode = recCarrier.Employer_zipcode;
            // After this returns, the getter sets the shared flag, and no later read on this
            // instance reaches this method again.
            this.Employer_phone = recCarrier.Employer_phone;
        }

        /// <summary>
        /// This int field has no initializer, so it holds 0 until the carrier load assigns it.
        /// </summary>
        int Inscarrier_insid;
        string Inscarrier_insconame = string.Empty;
        string Inscarrier_groupname = string.Empty;
        string Inscarrier_street1 = string.Empty;
        string Inscarrier_street2 = string.Empty;
        string Inscarrier_city = string.Empty;
        string Inscarrier_state = string.Empty;
        string Inscarrier_zipcode = string.Empty;
        string Inscarrier_phone = string.Empty;
        string Inscarrier_phoneext = string.Empty;
        string Inscarrier_groupnum = string.Empty;
        string Inscarrier_payerid = string.Empty;
        /// <summary>
        /// These int and byte fields start at 0 until LoadInsCarrierInfo assigns them.
        /// </summary>
        int Claim_insuredid;
        byte Claim_sigonfile;
        int Claim_inspartyid;
        int Claim_empid;
        int Claim_claimid;
        string Claim_idnum = string.Empty;
        int Employer_empid;
        string Employer_name = string.Empty;
        string Employer_street1 = string.Empty;
        string Employer_street2 = string.Empty;
        string Employer_city = string.Empty;
        string Employer_state = string.Empty;
        string Employer_zipcode = string.Empty;
        string Employer_phone = string.Empty;
        /// <summary>
        /// This is the backing field for _claim_insid and is filled by LoadInsCarrierInfo. It is
        /// distinct from the pass-through _claim_insiid, which reads the claim record.
        /// </summary>
        int Claim_insid;
        #endregion

        //--- Claim Procedures ---//
        #region Claim Procedures

        private bool isClaimProceduresLoaded = false;
        /// <summary>
        /// The same list instance is returned on every read, so callers share it and see any
        /// changes made to it.
        /// </summary>
        public List<IRallatoClaimProcedureInfo> _claim_procedures { get { if (isClaimProceduresLoaded == false) { LoadClaimProcedures(); isClaimProceduresLoaded = true; } return this.Claim_procedures; } }
        /// <summary>
        /// The list is created with the instance, so _claim_procedures never returns null. Loads
        /// only add to it, and nothing in this class clears it.
        /// </summary>
        List<IRallatoClaimProcedureInfo> Claim_procedures = new List<IRallatoClaimProcedureInfo>();

        /// <summary>
        /// Builds the base select for v_ClaimProcedureInfo, limits it to this claim, and wraps each
        /// row in a ClaimProcedureInfo.
        /// </summary>
        private void LoadClaimProcedures()
        {
            // If procedures are the first group read, this is where the Manager and Connection get
            // created for the whole instance.
            this.ConnectionOpenCheck();
            // The base select comes from the connection, so the connection must exist before this
            // call.
            string strSql = this._connection.GenerateBaseSelectStatementStringForAdhocQuery<v_ClaimProcedureInfo>();

            // The claim id is supplied through the SPParamTuple below, not concatenated into the
            // SQL text.
            strSql += " WHERE claim_id = ?";

            // An empty result adds nothing, so _claim_procedures stays an empty list, not null.
            EntityCollection<v_ClaimProcedureInfo> recList = this._connection.ExecuteSQLQuerySelect<v_ClaimProcedureInfo>(strSql, new SPParamTuple("@proc_claimid", this._claim_claimid));
            // Example: a claim with three procedure rows gives three ClaimProcedureInfo wrappers,
            // added in the order the collection enumerates them. _claim_procedures then returns
            // that same three-item list on every later read.
            foreach (v_ClaimProcedureInfo item in recList)
            {
                // If enumeration throws part way, the items already added stay in Claim_procedures
                // and the flag stays false. The next read then loads again and appends to the same
                // list.
                this.Claim_procedures.Add(new ClaimProcedureInfo(item));
            }
        }
        #endregion

        /// <summary>
        /// Creates the Manager and Connection lazily, on the first load of any group. All later
        /// loaders on this instance reuse that same connection.
        /// </summary>
        private void ConnectionOpenCheck()
        {
            // The check is not synchronized. Two threads reading different groups for the first
            // time may each create a connection, and the last assignment wins.
            if (this._connection == null)
            {
                // Both assignments sit inside the null test, so a Manager is constructed only when
                // no connection exists yet.
                this.man = new Manager();
                // If CreateConnection throws, man is already set but _connection stays null. The
                // calling loader passes the exception on, its group flag stays false, and the next
                // load repeats both steps with a new Manager.
                this._connection = man.CreateConnection();
            }
        }
    }
}
