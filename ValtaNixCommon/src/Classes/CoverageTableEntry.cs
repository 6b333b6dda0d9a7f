using ValtaNix.Common.Interfaces;
using Rallato.Common.Claims;
using Rallato.PORep.ViewBasedClasses;

namespace ValtaNix.Common.Classes
{
    /// <summary>
    /// Read-only view of one coverage table row. Each property returns the stored column, with no
    /// range check on the percent, age or copayment.
    /// </summary>
    class CoverageTableEntry : IRallatoCovTableData
    {
        private v_CoverageTableRec _covRec;

        /// <summary>
        /// Internal, so only this assembly builds entries. InsuranceCarrier.CoverageData creates
        /// one for each coverage row.
        /// </summary>
        internal CoverageTableEntry(v_CoverageTableRec covRec)
        {
            _covRec = covRec;
        }

        /// <summary>
        /// The ID.
        /// </summary>
        public int TableId { get { return _covRec.Table_id; } }
        /// <summary>
        /// The Beginning procedure code.
        /// </summary>
        public string BeginingProc { get { return _covRec.Begining_proc; } }
        /// <summary>
        /// The ending procedure code.
        /// </summary>
        public string EndingProc { get { return _covRec.Ending_proc; } }
        /// <summary>
        /// The copayment.
        /// </summary>
        public decimal CoPayment { get { return _covRec.Copayment; } }
        /// <summary>
        /// The percent coverage.
        /// </summary>
        public int PercentCov { get { return _covRec.Percent_cov; } }
        /// <summary>
        /// Requires preauthorization.
        /// </summary>
        public bool RequiresPreAuth
        {
            get
            {
                // The stored flag is numeric, and any non-zero value counts as requiring
                // preauthorization. For example, 1 and 2 both give true, and only 0 gives false.
                if (_covRec.Requires_preauth != 0) return true;
                return false;
            }
        }
        /// <summary>
        /// The name.
        /// </summary>
        public string Name { get { return _covRec.Name; } }
        /// <summary>
        /// The Cutoff age.
        /// </summary>
        public int Cutoff_Age { get { return _covRec.Cutoff_age; } }
        /// <summary>
        /// The deductible type byte.
        /// </summary>
        public EDeductibleType DeductibleType { get { return _covRec.Deductible_type; } }
    }
}
