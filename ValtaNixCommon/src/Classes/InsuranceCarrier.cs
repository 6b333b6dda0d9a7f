using System.Collections.Generic;
using ValtaNix.Common.Interfaces;
using Rallato.Common.APICore;
using Rallato.Persist.Core;
using Rallato.PORep.ViewBasedClasses;
using Rallato.PORep.Domain;

namespace ValtaNix.Common.Classes
{
    /// <summary>
    /// Read-only view of one insurance plan row. Every scalar property returns the stored column
    /// unchanged. Only CoverageData builds new objects, and it does so on every read.
    /// </summary>
    class InsuranceCarrier : IRallatoInsurance
    {
        /// <summary>
        /// Set only by the constructor. No property or method here ever replaces it.
        /// </summary>
        private v_InsurancePlan _carrier;

        /// <summary>
        /// Unique ID of the Carrier record.
        /// </summary>
        public int ID
        {
            get
            {
                return _carrier.Ins_id;
            }
        }

        /// <summary>
        /// The name of the insurance carrier.
        /// </summary>
        public string Name
        {
            get
            {
                return _carrier.Ins_co_name;
            }
        }

        /// <summary>
        /// The name of the insurance's group.
        /// </summary>
        public string Group
        {
            get
            {
                return _carrier.Group_name;
            }
        }
        /// <summary>
        /// The group number of the Carrier, as seen in the carrier details.
        /// </summary>
        public string GroupNum
        {
            get
            {
                return _carrier.Group_number;
            }
        }
        /// <summary>
        /// Insurance's local number as seen in Carrier details.
        /// </summary>
        public string LocalNum
        {
            get
            {
                return _carrier.Local_number;
            }
        }
        /// <summary>
        /// Insurance carrier's national ID as seen in the carrier details.
        /// </summary>
        public string NationalID
        {
            get
            {
                return _carrier.National_plan_id;
            }
        }
        /// <summary>
        /// EmployerID number used to identify the employer group.
        /// </summary>
        public int EmployerID
        {
            get
            {
                // An int ID for the employer group, unlike the string group and plan numbers
                // above.
                return _carrier.Employer_id;
            }
        }
        /// <summary>
        /// Contact Name of the who to reach at the insurance carrier.
        /// </summary>
        public string Contact
        {
            get
            {
                return _carrier.Contact;
            }
        }
        /// <summary>
        /// The insurance carrier's payor ID as seen in the carrier details.
        /// </summary>
        public string PayorID
        {
            get
            {
                return _carrier.Payor_id;
            }
        }
        /// <summary>
        /// Month insurance carrier's policy renews by plan year. 1-12.
        /// </summary>
        public short RenewalMonth
        {
            get
            {
                // This is a short, returned as stored. The 1-12 range in the summary is not
                // checked here.
                return _carrier.Renew_month;
            }
        }
        /// <summary>
        /// The maximum limit the insurance carrier will cover per person.
        /// </summary>
        public decimal MaxPerPerson
        {
            get
            {
                // The maximums and all deductible amounts are decimals taken straight from the
                // plan. No totals or comparisons between them are computed in this class.
                return _carrier.Max_cov_person;
            }
        }
        /// <summary>
        /// The maximum limit the insurance carrier will cover per family.
        /// </summary>
        public decimal MaxPerFamily
        {
            get
            {
                return _carrier.Max_cov_fam;
            }
        }
        /// <summary>
        /// The standard amount that the insurance carrier covers as deductible per person
        /// </summary>
        public decimal StandardDeductiblePerPerson
        {
            get
            {
                // The deductibles come in three groups: standard, other and preventive. Each group
                // has three amounts: per person, lifetime per person and per family. That gives
                // nine separate properties, each read independently.
                return _carrier.Std_ded_perperson;
            }
        }
        /// <summary>
        /// The standard amount that the insurance carrier covers as lifetime deductible per person
        /// </summary>
        public decimal StandardDeductiblePerPersonLifeTime
        {
            get
            {
                return _carrier.Std_ded_perperson_lt;
            }
        }
        /// <summary>
        /// The standard amount that the insurance carrier covers as deductible per family
        /// </summary>
        public decimal StandardDeductiblePerFamily
        {
            get
            {
                return _carrier.Std_ded_perfam;
            }
        }
        /// <summary>
        /// The other amount that the insurance carrier covers as deductible per person
        /// </summary>
        public decimal OtherDeductiblePerPerson
        {
            get
            {
                return _carrier.Other_ded_perperson;
            }
        }
        /// <summary>
        /// The other amount that the insurance carrier covers as lifetime deductible per person
        /// </summary>
        public decimal OtherDeductiblePerPersonLifeTime
        {
            get
            {
                return _carrier.Other_ded_perperson_lt;
            }
        }
        /// <summary>
        /// The other amount that the insurance carrier covers as deductible per family
        /// </summary>
        public decimal OtherDeductiblePerFamily
        {
            get
            {
                return _carrier.Other_ded_perfam;
            }
        }
        /// <summary>
        /// The preventative amount that the insurance carrier covers as deductible per person
        /// </summary>
        public decimal PreventiveDeductiblePerPerson
        {
            get
            {
                // Preventive amounts follow the same per person, lifetime and per family split as
                // the standard and other groups above.
                return _carrier.Prv_ded_perperson; 
            }
        }
        /// <summary>
        /// The preventative amount that the insurance carrier covers as lifetime deductible per person
        /// </summary>
        public decimal PreventiveDeductiblePerPersonLifeTime
        {
            get
            {
                return _carrier.Prv_ded_perperson_lt;
            }
        }
        /// <summary>
        /// The preventative amount that the insurance carrier covers as deductible per family
        /// </summary>
        public decimal PreventiveDeductiblePerFamily
        {
            get
            {
                return _carrier.Prv_ded_perfam;
            }
        }
        /// <summary>
        /// Insurance carrier's phone number.
        /// </summary>
        public string Phone
        {
            get
            {
                return _carrier.Phone;
            }
        }
        /// <summary>
        /// Insurance carrier's phone number extention.
        /// </summary>
        public string PhoneExt
        {
            get
            {
                // The extension is a separate string. It is not joined to Phone here.
                return _carrier.Phone_ext;
            }
        }
        /// <summary>
        /// The first line of the insurance carrier's address
        /// </summary>
        public string Address_Line1
        {
            get
            {
                return _carrier.Address_line1;
            }
        }
        /// <summary>
        /// The second line of the insurance carrier's address
        /// </summary>
        public string Address_Line2
        {
            get
            {
                return _carrier.Address_line2;
            }
        }
        /// <summary>
        /// The city of the insurance carrier's address
        /// </summary>
        public string City
        {
            get
            {
                return _carrier.City;
            }
        }
        /// <summary>
        /// The state of the insurance carrier's address
        /// </summary>
        public string State
        {
            get
            {
                return _carrier.State;
            }
        }
        /// <summary>
        /// The zip code of the insurance carrier's address.
        /// </summary>
        public string Zip
        {
            get
            {
                return _carrier.Zipcode;
            }
        }

        /// <summary>
        /// Coverage table entries seen in the carrier settings.
        /// </summary>
        public List<IRallatoCovTableData> CoverageData { 
            get
            {
                // If the plan returns null here, the foreach below throws a
                // NullReferenceException.
                List<v_CoverageTableRec> domainData = _carrier.CoverageTableData;
                // A new list is built on every read. Adding or removing items in the returned list
                // does not change the plan, and two reads give two different list instances.
                List<IRallatoCovTableData> comData = new List<IRallatoCovTableData>();
                foreach (v_CoverageTableRec c in domainData)
                {
                    // One wrapper per row, kept in the plan's order. For example, a plan with 3
                    // coverage rows yields a list of 3 entries, in the same order, on each read.
                    comData.Add(new CoverageTableEntry(c));
                }
                return comData;
            }
        }

        public InsuranceCarrier(v_InsurancePlan rec)
        {
            // The plan row is stored as passed. Every property above reads it.
            _carrier = rec;
        }
    }
}
