/*
 * Read-only patient record that exposes both raw keys and resolved objects. GuarID, PriProviderID,
 * EmployerID and the insured ids sit beside Guarantor, PrimaryProvider, EmployedBy and the
 * insurance members, so a caller can read either the key or the linked record. AppendPatientNote
 * and AddOfficeJournalEntry are its only methods, and each returns bool.
 */
using System;
using System.Collections.Generic;
using Rallato.Common.Patient;
using Rallato.Common.Misc;

namespace ValtaNix.Common.Interfaces
{
    public interface IRallatoPatient
    {
        int PatID { get;}

        string GUID { get;}

        string LastName { get;}

        string FirstName { get;}

        string MI { get;}

        string PreferredName { get;}

        string Salutation { get;}

        string Title { get;}

        /// <summary>
        /// GuarID and GuarGUID are int and string keys, and Guarantor returns another
        /// IRallatoPatient.
        /// </summary>
        int GuarID { get;}

        string GuarGUID { get;}

        string Address_Line1 { get;}

        string Address_Line2 { get;}

        string City { get;}

        string State { get;}

        string Zipcode { get;}

        string HomePhone { get;}

        string WorkPhone { get;}

        string WorkExt { get;}

        string OtherPhone { get;}

        string MobilePhone { get;}

        string ChartNum { get;}

        string SSN { get;}

        string PriProviderID { get; }

        string PriProviderLastName { get; }

        string PriProviderFirstName { get; }

        string SecProviderID { get; }

        string SecProviderLastName { get; }

        string SecProviderFirstName { get; }

        /// <summary>
        /// Gender and Status are each exposed twice, once as a raw int and once as the ESex or
        /// EPatientStatus enum.
        /// </summary>
        int Gender { get;}

        ESex GenderEnum { get;}

        int Status { get;}

        EPatientStatus StatusEnum { get;}

        /// <summary>
        /// Visit and appointment dates are DateTime, which cannot be null, so a missing date must
        /// still come back as some actual value.
        /// </summary>
        DateTime BirthDate { get;}

        DateTime FirstVisitDate { get;}

        DateTime LastVisitDate { get;}

        DateTime LastMissedAppt { get;}

        int NumberOfMissedAppts { get;}

        string Email { get;}

        string Fax { get;}

        string Note { get;}

        string GuarNote { get;}

        Byte PrivacyFlags { get;}

        int EmployerID { get;}

        /// <summary>
        /// Four insured ids cover primary and secondary, dental and medical coverage, and the four
        /// IRallatoInsurance members below return plans in the same arrangement.
        /// </summary>
        int PriDentalInsuredID { get;}

        int PriMedicalInsuredID { get;}

        int SecDentalInsuredID { get;}

        int SecMedicalInsuredID { get;}

        string DriversLicense { get;}

        int NextApptID { get;}

        DateTime NextApptDate { get;}

        string FormatName_LFM { get;}

        string FormatName_LFMP { get;}

        IRallatoPatient Guarantor { get;}

        IRallatoProvider PrimaryProvider { get;}

        IRallatoProvider SecondaryProvider { get;}

        IRallatoAppointment NextAppt { get;}

        /// <summary>
        /// FutureAppointments is a List, separate from the single NextAppt and its NextApptID and
        /// NextApptDate.
        /// </summary>
        List<IRallatoAppointment> FutureAppointments { get; }

        IRallatoInsurance PrimaryDentalInsurance { get;}

        IRallatoInsurance SecondaryDentalInsurance { get;}

        IRallatoInsurance PrimaryMedicalInsurance { get;}

        IRallatoInsurance SecondaryMedicalInsurance { get; }

        IRallatoEmployer EmployedBy { get;}

        bool AppendPatientNote(string text);

        bool AddOfficeJournalEntry(MiscEnums.EJournalContactType type,
            string providerId, DateTime contactDate, string contactDescription,
            string noteText);
    }
}
