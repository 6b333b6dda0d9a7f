using ValtaNix.Common.Interfaces;
using Rallato.PORep.ViewBasedClasses;

namespace ValtaNix.Common.Classes
{
    /// <summary>
    /// Class used to access the appointment status.
    /// </summary>
    class DEF_ApptStatus : IRallatoDef_ApptStatus
    {
        /// <summary>
        /// The definition row behind ID and Description. It is set once in the constructor and
        /// never replaced.
        /// </summary>
        private v_DEF_ApptStatus _rec;

        public DEF_ApptStatus(v_DEF_ApptStatus rec)
        {
            _rec = rec; 
        }


        /// <summary>
        /// Appointment status ID.
        /// </summary>
        public int ID
        {
            get { return _rec.ID; }
        }
        /// <summary>
        /// Appointment status description.
        /// </summary>
        public string Description
        {
            get { return _rec.Description; }
        }
    }
}
