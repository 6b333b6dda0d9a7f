using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using Rallato.Common.Appointment;
using Rallato.Common.Misc;
using Rallato.Common.Patient;
using Rallato.Common.Procedures;
using Rallato.Persist.Core;
using Rallato.PORep.ViewBasedClasses;

namespace ValtaNix.Common.Interfaces
{
    /// <summary>
    /// Patient view. Scalar properties map to the columns named in each summary, while the
    /// related-object properties query the database on first use.
    /// </summary>
    public interface IRallatoPatient
    {
        /// <summary>
        /// PatID  === patient_id
        /// </summary>
        int PatID
        {
            get;
        }

        /// <summary>
        /// GUID === patient_guid
        /// </summary>
        string GUID
        {
            get;
        }

        /// <summary>
        /// LastName === last_name
        /// </summary>
        string LastName
        {
            get;
        }

        /// <summary>
        /// FirstName  === first_name
        /// </summary>
        string FirstName
        {
            get;
        }

        /// <summary>
        /// MI === mi
        /// </summary>
        string MI
        {
            get;
        }

        /// <summary>
        /// PreferredName  === preferred_name
        /// </summary>
        string PreferredName
        {
            get;
        }

        /// <summary>
        /// Salutation
        /// </summary>
        string Salutation
        {
            get;
        }

        /// <summary>
        /// Title
        /// </summary>
        string Title
        {
            get;
        }

        /// <summary>
        /// GuarID
        /// </summary>
        int GuarID
        {
            get;
        }

        /// <summary>
        /// GuarGUID
        /// </summary>
        string GuarGUID
        {
            get;
        }

        /// <summary>
        /// Address_line1
        /// </summary>
        string Address_Line1
        {
            get;
        }

        /// <summary>
        /// Address_Line2
        /// </summary>
        string Address_Line2
        {
            get;
        }

        /// <summary>
        /// City
        /// </summary>
        string City
        {
            get;
        }

        /// <summary>
        /// State
        /// </summary>
        string State
        {
            get;
        }

        /// <summary>
        /// Zipcode === zipcode
        /// </summary>
        string Zipcode
        {
            get;
        }

        /// <summary>
        /// HomePhone
        /// </summary>
        string HomePhone
        {
            get;
        }

        /// <summary>
        /// WorkPhone === work_phone
        /// </summary>
        string WorkPhone
        {
            get;
        }

        /// <summary>
        /// WorkExt === work_ext
        /// </summary>
        string WorkExt
        {
            get;
        }

        /// <summary>
        /// OtherPhone === other_phone
        /// </summary>
        string OtherPhone
        {
            get;
        }

        /// <summary>
        /// MobilePhone === mobile_phone
        /// </summary>
        string MobilePhone
        {
            get;
        }

        /// <summary>
        /// ChartNum === chart_num
        /// </summary>
        string ChartNum
        {
            get;
        }

        /// <summary>
        /// SSN === social_sec_num
        /// </summary>
        string SSN
        {
            get;
        }

        /// <summary>
        /// PriProviderID === pri_provider_id
        /// </summary>
        string PriProviderID
        {
            get;
        }

        /// <summary>
        /// PriProviderLastName === pri_provider_last_name
        /// </summary>
        string PriProviderLastName
        {
            get;
        }

        /// <summary>
        /// PriProviderFirstName === pri_provider_first_name;
        /// </summary>
        string PriProviderFirstName
        {
            get;
        }

        /// <summary>
        /// SecProviderID === sec_provider_id;
        /// </summary>
        string SecProviderID
        {
            get;
        }

        /// <summary>
        /// SecProviderLastName === sec_provider_last_name
        /// </summary>
        string SecProviderLastName
        {
            get;
        }

        /// <summary>
        /// SecProviderFirstName === sec_provider_first_name
        /// </summary>
        string SecProviderFirstName
        {
            get;
        }

        /// <summary>
        /// Gender === gender
        /// </summary>
        int Gender
        {
            get;
        }

        /// <summary>
        /// Gender === gender
        /// </summary>
        ESex GenderEnum
        {
            get;
        }

        /// <summary>
        /// Status === status
        /// </summary>
        int Status
        {
            get;
        }

        /// <summary>
        /// Status === status
        /// </summary>
        EPatientStatus StatusEnum
        {
            get;
        }

        /// <summary>
        /// BirthDate === birth_date
        /// </summary>
        DateTime BirthDate
        {
            get;
        }

        /// <summary>
        /// FirstVisitDate === first_visit_date
        /// </summary>
        DateTime FirstVisitDate
        {
            get;
        }

        /// <summary>
        /// LastVisitDate === last_visit_date
        /// </summary>
        DateTime LastVisitDate
        {
            get;
        }

        /// <summary>
        /// LastMissedAppt === last_missed_appointment
        /// </summary>
        DateTime LastMissedAppt
        {
            get;
        }

        /// <summary>
        /// NumberOfMissedAppts === num_of_missed_appointments
        /// </summary>
        int NumberOfMissedAppts
        {
            get;
        }

        /// <summary>
        /// Email    === email
        /// </summary>
        string Email
        {
            get;
        }

        /// <summary>
        /// Fax === fax
        /// </summary>
        string Fax
        {
            get;
        }

        /// <summary>
        /// Note = note
        /// </summary>
        string Note
        {
            get;
        }

        /// <summary>
        /// GuarNote == GuarantorNote
        /// </summary>
        string GuarNote
        {
            get;
        }

        /// <summary>
        /// PrivacyFlags === mbrprivacyflags
        /// </summary>
        byte PrivacyFlags
        {
            get;
        }

        /// <summary>
        /// EmployerID == employer_id
        /// </summary>
        int EmployerID
        {
            get;
        }

        /// <summary>
        /// PriDentalInsuredID === primdentalinsuredid
        /// </summary>
        int PriDentalInsuredID
        {
            get;
        }

        /// <summary>
        /// PriMedicalInsuredID === primmedicalinsuredid
        /// </summary>
        int PriMedicalInsuredID
        {
            get;
        }

        /// <summary>
        /// SecDentalInsuredID === secdentalinsuredid
        /// </summary>
        int SecDentalInsuredID
        {
            get;
        }

        /// <summary>
        /// SecMedicalInsuredID === secmedicalinsuredid
        /// </summary>
        int SecMedicalInsuredID
        {
            get;
        }

        /// <summary>
        /// DriversLicense === driverslicense
        /// </summary>
        string DriversLicense
        {
            get;
        }

        /// <summary>
        /// NextApptID
        /// Note that this should only be used for existing patients
        /// Check for (patientid == 0) before using to tell whether or not this is a new patient
        /// </summary>
        int NextApptID
        {
            get;
        }

        /// <summary>
        /// NextApptDate
        /// Returns DateTime.MinValue if no appt is upcoming
        /// </summary>
        DateTime NextApptDate
        {
            get;
        }

        /// <summary>
        /// NextAppt
        /// Note that this should only be used for existing patients
        /// Check for (patientid == 0) before using to tell whether or not this is a new patient
        /// </summary>
        IRallatoAppointment NextAppt
        {
            get;
        }

        /// <summary>
        /// PrimaryProvider === pri_provider_id
        /// </summary>
        IRallatoProvider PrimaryProvider
        {
            get;
        }

        /// <summary>
        /// SecondaryProvider === sec_provider_id
        /// </summary>
        IRallatoProvider SecondaryProvider
        {
            get;
        }

        /// <summary>
        /// Guarantor === guar_id
        /// </summary>
        IRallatoPatient Guarantor
        {
            get;
        }

        /// <summary>
        /// FutureAppointments
        /// List of future appointments accociated to the patient
        /// Note that this should only be used for existing patients
        /// Check for (patientid == 0) before using to tell whether or not this is a new patient
        /// </summary>
        List<IRallatoAppointment> FutureAppointments
        {
            get;
        }

        /// <summary>
        /// PrimaryDentalInsurance === primdentalinsuredid
        /// </summary>
        IRallatoInsurance PrimaryDentalInsurance
        {
            get;
        }

        /// <summary>
        /// SecondaryDentalInsurance === secdentalinsuredid
        /// </summary>
        IRallatoInsurance SecondaryDentalInsurance
        {
            get;
        }

        /// <summary>
        /// PrimaryMedicalInsurance === primmedicalinsuredid
        /// </summary>
        IRallatoInsurance PrimaryMedicalInsurance
        {
            get;
        }

        /// <summary>
        /// SecondaryMedicalInsurance === secmedicalinsuredid
        /// </summary>
        IRallatoInsurance SecondaryMedicalInsurance
        {
            get;
        }

        /// <summary>
        /// EmployedBy === employer_id
        /// </summary>
        IRallatoEmployer EmployedBy
        {
            get;
        }

        /// <summary>
        /// FormatName_LFM
        /// Formats the patient name by Last, First Middle
        /// </summary>
        string FormatName_LFM
        {
            get;
        }

        /// <summary>
        /// FormatName_LFM
        /// Formats the patient name by Last, First Middle (Preferred)
        /// </summary>
        string FormatName_LFMP
        {
            get;
        }

        /// <summary>
        /// Loads the patient details by using the id passed in
        /// 
        /// Note that this should only be used for existing patients
        /// Check for (patientid == 0) before using to tell whether or not this is a new patient
        /// </summary>
        /// <param name="ID">The Patient ID</param>
        void LoadByID(int ID);

        /// <summary>
        /// Loads the patient details by using the guid passed in
        /// 
        /// Note that this should only be used for existing patients
        /// Check for (patientid == 0) before using to tell whether or not this is a new patient
        /// </summary>
        /// <param name="GUID">The Patient guid</param>
        void LoadByGuid(string GUID);

        /// <summary>
        /// Appends a note to the beginning of a patient their current note
        /// </summary>
        /// <param name="text">Text to append</param>
        /// <returns>Returns true if successful</returns>
        /// <remarks>Max note length is 3999, anyting above this will be truncated</remarks>
        bool AppendPatientNote(string text);

        /// <summary>
        /// Adds a new entry to a patients journal
        /// </summary>
        /// <param name="type">Journal type, see Rallato.Common.Misc.MiscEnums.EJournalContactType</param>
        /// <param name="providerId">Provider ID that is to be associated to the entry</param>
        /// <param name="contactDate">Date the contact occurs</param>
        /// <param name="contactDescription">Optional contact description</param>
        /// <param name="noteText">Text for the journal entry</param>
        /// <returns>True on success, false on failure</returns>
        bool AddOfficeJournalEntry(MiscEnums.EJournalContactType type, string providerId, DateTime contactDate, string contactDescription, string noteText);

        /// <summary>
        /// Creates a new patient in the database
        /// 
        /// Note that this should only be used for new patients
        /// To use for existing patients create an instance using the default constructor and use LoadByID
        /// </summary>
        /// <param name="fname">Patient first name</param>
        /// <param name="lname">Patient last name</param>
        /// <param name="provider">Primary provider ID to assign to new patient</param>
        /// <param name="linktoid">ID of existing patient to link to new patient - can be a family member or guarantor</param>
        /// <returns>IRallatoPatient object represeting the newly created patient object</returns>
        IRallatoPatient CreateNewPatient(string fname, string lname, string provider, int linktoid);

        /// <summary>
        /// Creates a new patient from an existing appt in the database
        /// </summary>
        /// <param name="apptid">Existing appointment ID</param>
        /// <param name="linktoid">ID of existing patient to link to new patient - can be a family member or guarantor</param>
        /// <returns>IRallatoPatient object represeting the newly created patient object</returns>
        IRallatoPatient CreateNewPatientFromAppt(int apptid, int linktoid);
    }
}
