/*
 * Read-only insurance plan, returned by IRallatoDataProvider.GetInsuranceByID and by the patient's
 * dental and medical insurance members. Its coverage rows are in CoverageData.
 */
using System;
using System.Collections.Generic;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoInsurance
    {
        int ID { get;}

        string Name { get; }

        string Group { get;}

        string GroupNum { get; }

        string LocalNum { get;}

        string PayorID { get; }

        string NationalID { get; }

        int EmployerID { get;}

        string Contact { get;}

        Int16 RenewalMonth { get;}

        decimal MaxPerPerson { get;}

        decimal MaxPerFamily { get;}

        /// <summary>
        /// Deductibles repeat one pattern for the standard, other and preventive kinds: per person,
        /// per person lifetime, and per family, all decimal.
        /// </summary>
        decimal StandardDeductiblePerPerson { get;}

        decimal StandardDeductiblePerPersonLifeTime { get;}

        decimal StandardDeductiblePerFamily { get;}

        decimal OtherDeductiblePerPerson { get; }

        decimal OtherDeductiblePerPersonLifeTime { get; }

        decimal OtherDeductiblePerFamily { get; }

        decimal PreventiveDeductiblePerPerson { get;}

        decimal PreventiveDeductiblePerPersonLifeTime { get;}

        decimal PreventiveDeductiblePerFamily { get;}

        string Phone { get;}

        string PhoneExt { get;}

        string Address_Line1 { get;}

        string Address_Line2 { get;}

        string City { get; }

        string State { get;}

        string Zip { get; }

        /// <summary>
        /// CoverageData holds one IRallatoCovTableData per coverage row, as a mutable List.
        /// </summary>
        List<IRallatoCovTableData> CoverageData { get; }
    }
}
