// Stand-in for the host program's patient and provider objects (Rallato.POAssist, Rallato.PORep.*), read from the
// host database through the Rallato.Persist stand-in.
using Rallato.PORep.ViewBasedClasses;

namespace Rallato.POAssist
{
    public class Patient
    {
        internal v_Patient Record;
        public Patient(int patId) { Select(patId); }
        /// <summary>Makes this the patient with the given id (an empty patient when there is none).</summary>
        public void Select(int patId) { Record = new v_Patient(patId); }
        public int PatientId { get { return Record.Patient_id; } }
        /// <summary>The patient's GUID, the identifier integrators hold.</summary>
        public string PatientIdentifier { get { return Record.Patient_guid; } }
    }

    public class Provider
    {
        public readonly string ProviderId;
        public Provider(string provId) { ProviderId = provId; }
    }
}

namespace Rallato.PORep.Misc.SelectPatient
{
    public class SelectPatientRecord
    {
        internal readonly v_Patient Record;
        public SelectPatientRecord(int patId) { Record = new v_Patient(patId); }
        public int PatientId { get { return Record.Patient_id; } }
    }
}

namespace Rallato.PORep.FamilyFile
{
    public class SmallPatientRecord
    {
        public int PatientId;
        /// <summary>The patient with the given GUID, or null when there is none.</summary>
        public static SmallPatientRecord LoadByGUID(string guid)
        {
            v_Patient p = new v_Patient(guid);
            return p.Patient_id == 0 ? null : new SmallPatientRecord { PatientId = p.Patient_id };
        }
    }
}
