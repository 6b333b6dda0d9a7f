/*
 * Presents one claim's billing-provider and rendering-provider details from a
 * v_ClaimBillingRenderInfo row through IRallatoClaimBillingRenderInfo. The members form two
 * parallel groups, billing first and then rendering. Each group has an id, name parts, address,
 * phone, NPI, license and an additional provider id; the billing group also has a tax id and the
 * rendering group a specialty code. Every getter reads the wrapped record directly when called.
 */
using System;
using ValtaNix.Common.Interfaces;
using Rallato.PORep.ViewBasedClasses;

namespace ValtaNix.Common.Classes
{
    class ClaimBillingRenderInfo : IRallatoClaimBillingRenderInfo
    {
        /// <summary>
        /// Set only by the constructor, which accepts the record without a null check; every
        /// property dereferences it.
        /// </summary>
        private v_ClaimBillingRenderInfo _claimBilling;

        public ClaimBillingRenderInfo(v_ClaimBillingRenderInfo rec)
        {
            _claimBilling = rec;
        }

        #region IRallatoClaimBillingRenderInfo Members

        /// <summary>
        /// Claim id and guid come from the same row as the provider fields and identify the claim
        /// they belong to.
        /// </summary>
        public int _claim_id
        {
            get { return _claimBilling.Claim_id; }
        }

        public string _claim_guid
        {
            get { return _claimBilling.Claim_guid; }
        }

        /// <summary>
        /// Billing fields are returned exactly as stored: an empty billing value is not filled from
        /// the matching rendering field, and the rendering fields are not filled from billing
        /// either.
        /// </summary>
        public string _billing_provider_id
        {
            get { return _claimBilling.Billing_provider_id; }
        }

        public string _billing_provider_lastname
        {
            get { return _claimBilling.Billing_provider_lastname; }
        }

        public string _billing_provider_firstname
        {
            get { return _claimBilling.Billing_provider_firstname; }
        }

        public string _billing_provider_mi
        {
            get { return _claimBilling.Billing_provider_mi; }
        }

        public string _billing_provider_street1
        {
            get { return _claimBilling.Billing_provider_street1; }
        }

        public string _billing_provider_street2
        {
            get { return _claimBilling.Billing_provider_street2; }
        }

        public string _billing_provider_city
        {
            get { return _claimBilling.Billing_provider_city; }
        }

        public string _billing_provider_state
        {
            get { return _claimBilling.Billing_provider_state; }
        }

        public string _billing_provider_zipcode
        {
            get { return _claimBilling.Billing_provider_zipcode; }
        }

        public string _billing_provider_phone
        {
            get { return _claimBilling.Billing_provider_phone; }
        }

        public string _billing_provider_npi
        {
            get { return _claimBilling.Billing_provider_npi; }
        }

        public string _billing_provider_license
        {
            get { return _claimBilling.Billing_provider_license; }
        }

        /// <summary>
        /// The tax id exists only for the billing provider; there is no rendering counterpart.
        /// </summary>
        public string _billing_provider_tin
        {
            get { return _claimBilling.Billing_provider_tin; }
        }

        public string _billing_addtl_provider_id
        {
            get { return _claimBilling.Billing_addtl_provider_id; }
        }

        /// <summary>
        /// The rendering group starts here and follows the same member order as the billing group.
        /// </summary>
        public string _rendering_provider_id
        {
            get { return _claimBilling.Rendering_provider_id; }
        }

        public string _rendering_provider_lastname
        {
            get { return _claimBilling.Rendering_provider_lastname; }
        }

        public string _rendering_provider_firstname
        {
            get { return _claimBilling.Rendering_provider_firstname; }
        }

        public string _rendering_provider_mi
        {
            get { return _claimBilling.Rendering_provider_mi; }
        }

        public string _rendering_provider_street1
        {
            get { return _claimBilling.Rendering_provider_street1; }
        }

        public string _rendering_provider_street2
        {
            get { return _claimBilling.Rendering_provider_street2; }
        }

        public string _rendering_provider_city
        {
            get { return _claimBilling.Rendering_provider_city; }
        }

        public string _rendering_provider_state
        {
            get { return _claimBilling.Rendering_provider_state; }
        }

        public string _rendering_provider_zipcode
        {
            get { return _claimBilling.Rendering_provider_zipcode; }
        }

        public string _rendering_provider_phone
        {
            get { return _claimBilling.Rendering_provider_phone; }
        }

        public string _rendering_provider_npi
        {
            get { return _claimBilling.Rendering_provider_npi; }
        }

        public string _rendering_provider_license
        {
            get { return _claimBilling.Rendering_provider_license; }
        }

        /// <summary>
        /// Returned as a raw byte code, without translation.
        /// </summary>
        public Byte _rendering_specialty_code
        {
            get { return _claimBilling.Rendering_specialty_code; }
        }

        public string _rendering_addtl_provider_id
        {
            get { return _claimBilling.Rendering_addtl_provider_id; }
        }

        #endregion
    }
}
