/*
 * Wraps one v_DEF_Specialty row as an IRallatoDef_Specialty, exposing its ID and Description
 * read-only by forwarding each property to the stored row.
 */
using ValtaNix.Common.Interfaces;
using Rallato.Persist.Core;
using Rallato.PORep.ViewBasedClasses;

namespace ValtaNix.Common.Classes
{
    class DEF_Specialty : IRallatoDef_Specialty
    {
        private v_DEF_Specialty _specialty;

        /// <summary>
        /// Stores spec without a null check; a null row only fails when ID or Description is read.
        /// </summary>
        public DEF_Specialty(v_DEF_Specialty spec)
        {
            _specialty = spec; 
        }

        /// <summary>
        /// ID of the Specialty.
        /// </summary>
        public int ID
        {
            get { return _specialty.ID; }
        }

        /// <summary>
        /// Description of the Specialty.
        /// </summary>
        public string Description
        {
            get { return _specialty.Description; }
        }
    }
}
