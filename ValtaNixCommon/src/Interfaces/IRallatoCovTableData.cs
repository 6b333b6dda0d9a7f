/*
 * Read-only coverage row listed by IRallatoInsurance.CoverageData. It pairs a procedure range of
 * two strings with copay, percent, pre-authorization and deductible type.
 */
using System;
using Rallato.Common.Claims;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoCovTableData
    {
        int TableId { get; }
        string BeginingProc { get; }
        string EndingProc { get; }
        decimal CoPayment { get; }
        int PercentCov { get; }
        Boolean RequiresPreAuth { get; }
        string Name { get; }
        int Cutoff_Age { get; }
        EDeductibleType DeductibleType { get; }
    }
}
