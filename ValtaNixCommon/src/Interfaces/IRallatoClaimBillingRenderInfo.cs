namespace ValtaNix.Common.Interfaces
{
    /// <summary>
    /// Claim billing and rendering implementation that exists for each Pelnero claim
    /// </summary>
    public interface IRallatoClaimBillingRenderInfo
    {
        /// <summary>
        /// Claim id
        /// </summary>
        int _claim_id
        {
            get;
        }

        /// <summary>
        /// Claim GUID
        /// </summary>
        string _claim_guid
        {
            get;
        }

        /// <summary>
        /// Billing provider ID
        /// </summary>
        string _billing_provider_id
        {
            get;
        }

        /// <summary>
        /// Billing provider last name
        /// </summary>
        string _billing_provider_lastname
        {
            get;
        }

        /// <summary>
        /// Billing provider first name
        /// </summary>
        string _billing_provider_firstname
        {
            get;
        }

        /// <summary>
        /// Billing provider middle initial
        /// </summary>
        string _billing_provider_mi
        {
            get;
        }

        /// <summary>
        /// Billing provider street address
        /// </summary>
        string _billing_provider_street1
        {
            get;
        }

        /// <summary>
        /// Billing provider street address
        /// </summary>
        string _billing_provider_street2
        {
            get;
        }

        /// <summary>
        /// Billing provider city
        /// </summary>
        string _billing_provider_city
        {
            get;
        }

        /// <summary>
        /// Billing provider state
        /// </summary>
        string _billing_provider_state
        {
            get;
        }

        /// <summary>
        /// Billing provider zipcode
        /// </summary>
        string _billing_provider_zipcode
        {
            get;
        }

        /// <summary>
        /// Billing provider phone
        /// </summary>
        string _billing_provider_phone
        {
            get;
        }

        /// <summary>
        /// Billing provider NPI
        /// </summary>
        string _billing_provider_npi
        {
            get;
        }

        /// <summary>
        /// Billing provider license
        /// </summary>
        string _billing_provider_license
        {
            get;
        }

        /// <summary>
        /// Billing provider TIN
        /// </summary>
        string _billing_provider_tin
        {
            get;
        }

        /// <summary>
        /// Billing provider additional provider Id
        /// </summary>
        string _billing_addtl_provider_id
        {
            get;
        }

        /// <summary>
        /// Rendering provider ID
        /// </summary>
        string _rendering_provider_id
        {
            get;
        }

        /// <summary>
        /// Rendering provider last name
        /// </summary>
        string _rendering_provider_lastname
        {
            get;
        }

        /// <summary>
        /// Rendering provider first name
        /// </summary>
        string _rendering_provider_firstname
        {
            get;
        }

        /// <summary>
        /// Rendering provider middle initial
        /// </summary>
        string _rendering_provider_mi
        {
            get;
        }

        /// <summary>
        /// Rendering provider street address
        /// </summary>
        string _rendering_provider_street1
        {
            get;
        }

        /// <summary>
        /// Rendering provider street address
        /// </summary>
        string _rendering_provider_street2
        {
            get;
        }

        /// <summary>
        /// Rendering provider city
        /// </summary>
        string _rendering_provider_city
        {
            get;
        }

        /// <summary>
        /// Rendering provider state
        /// </summary>
        string _rendering_provider_state
        {
            get;
        }

        /// <summary>
        /// Rendering provider zipcode
        /// </summary>
        string _rendering_provider_zipcode
        {
            get;
        }

        /// <summary>
        /// Rendering provider phone
        /// </summary>
        string _rendering_provider_phone
        {
            get;
        }

        /// <summary>
        /// Rendering provider NPI
        /// </summary>
        string _rendering_provider_npi
        {
            get;
        }

        /// <summary>
        /// Rendering provider license
        /// </summary>
        string _rendering_provider_license
        {
            get;
        }

        /// <summary>
        /// Rendering provider specialty code
        /// </summary>
        byte _rendering_specialty_code
        {
            get;
        }

        /// <summary>
        /// Rendering provider additional provider Id
        /// </summary>
        string _rendering_addtl_provider_id
        {
            get;
        }
    }
}
