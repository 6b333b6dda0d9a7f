using System;
using System.Collections.Generic;
using System.Data;
using Rallato.Common.Appointment;
using Rallato.Common.Referral;

namespace ValtaNix.Common.Interfaces
{
    /// <summary>
    /// IRallatoAppointment
    /// The appointment interface is a wrapper around the v_appointment view
    /// in pelnero, and contains all fields that are saved to the rallato database,
    /// voided in several cases and active in others
    /// 
    /// This wrapper also gathers related objects for the appointment:
    /// IRallatoPatient Patient
    /// IRallatoProvider Provider
    /// IRallatoStaff Staff
    /// IRallatoNote Note
    /// 
    /// Don't forget Save() when updating or creating new appointments with this object
    /// </summary>
    public interface IRallatoAppointment
    {
        /// <summary>
        /// Modified_Time_Stamp => modified_time_stamp
        /// </summary>
        DateTime Modified_Time_Stamp
        {
            get;
        }

        /// <summary>
        /// Appointment_id => appointment_id
        /// </summary>
        int Appointment_id
        {
            get;
            set;
        }

        /// <summary>
        /// Appointment_date => appointment_date
        /// </summary>
        DateTime Appointment_date
        {
            get;
            set;
        }

        /// <summary>
        /// Operatory_id => operatory_id
        /// </summary>
        string Operatory_id
        {
            get;
            set;
        }

        /// <summary>
        /// Provider_id => provider_id
        /// </summary>
        string Provider_id
        {
            get;
            set;
        }

        /// <summary>
        /// Additional_provider_id => additional_provider_id
        /// </summary>
        string Additional_provider_id
        {
            get;
            set;
        }

        /// <summary>
        /// Staff_id => staff_id
        /// </summary>
        string Staff_id
        {
            get;
            set;
        }

        /// <summary>
        /// Appt_Broken => appt_broken
        /// </summary>
        bool Appt_broken
        {
            get;
        }

        /// <summary>
        /// Patient_id => patient_id
        /// </summary>
        int Patient_id
        {
            get;
            set;
        }

        /// <summary>
        /// Patient_guid => patient_guid
        /// </summary>
        string Patient_guid
        {
            get;
        }

        /// <summary>
        /// Patient_name => patient_name
        /// </summary>
        string Patient_name
        {
            get;
            set;
        }

        /// <summary>
        /// Patient_phone => patient_phone
        /// </summary>
        string Patient_phone
        {
            get;
            set;
        }

        /// <summary>
        /// Amount => amount
        /// </summary>
        decimal Amount
        {
            get;
            set;
        }

        /// <summary>
        /// Broken_date => broken_date
        /// </summary>
        DateTime Broken_date
        {
            get;
        }

        /// <summary>
        /// Appt_schedule_type => appt_schedule_type
        /// </summary>
        EApptScheduleFlags ApptScheduleType
        {
            get;
            set;
        }

        /// <summary>
        /// Length => length
        /// </summary>
        short Length
        {
            get;
            set;
        }

        /// <summary>
        /// Reason => reason
        /// </summary>
        string Reason
        {
            get;
            set;
        }

        /// <summary>
        /// Start_hour => start_hour
        /// </summary>
        byte Start_hour
        {
            get;
            set;
        }

        /// <summary>
        /// Start_minute => start_minute
        /// </summary>
        byte Start_minute
        {
            get;
            set;
        }

        /// <summary>
        /// Status_id => status_id
        /// </summary>
        byte Status_id
        {
            get;
            set;
        }

        /// <summary>
        /// Time_Pattern => time_pattern
        /// </summary>
        string Time_Pattern
        {
            get;
            set;
        }

        /// <summary>
        /// Access to the patient object contained by the appointment, this provides a view of the patient assigned to the appointment
        /// </summary>
        IRallatoPatient Patient
        {
            get;
        }

        /// <summary>
        /// Access to the provider object contained by the appointment, this provider is assigned as the primary provider to the appointment
        /// </summary>
        IRallatoProvider Provider
        {
            get;
        }

        /// <summary>
        /// Access to the staff object contained by the appointment, this provides a view of the staff assigned to the appointment
        /// </summary>
        IRallatoStaff Staff
        {
            get;
        }

        /// <summary>
        /// Access to the note for the appointment
        /// </summary>
        IRallatoNote Note
        {
            get;
        }

        /// <summary>
        /// Production_type => production_type
        /// </summary>
        byte ProductionType
        {
            get;
            set;
        }

        /// <summary>
        /// Follow up reason list, access and alter the followup reasons:
        /// 
        /// IEnumerator<ApptFollowupReason> ie = API.Appointments[1].FollowupList.GetEnumerator();
        /// while(ie.MoveNext())
        /// {
        ///     string note = ie.Current.Note;
        ///     int id = ie.Current.ID;
        /// }
        ///
        /// ApptFollowupReason newReason = new ApptFollowupReason();
        /// newReason.ID = 2;     // Note that this is not validated against the db - to confirm, view lpapptnote
        /// newReason.Note = "This follow up for the appointment is for testing purposes only";
        /// API.Appointments[1].FollowupList.Add(newreason);
        /// </summary>
        List<ApptFollowupReason> FollowupList
        {
            get;
            set;
        }

        /// <summary>
        /// Procedure list, access and alter the procedures:
        /// 
        /// IEnumberator<ApptProcedureInfo> ie = API.Appointments[1].Procedures.GetEnumerator();
        /// while(ie.MoveNext())
        /// {
        ///     string pcode = ie.Current.TpPCode;
        ///     int id = ie.Current.TreatmentPlanID;
        /// }
        /// 
        /// ApptProcedureInfo newProc = new ApptProcedureInfo();
        /// newProc.TpPCode = "4341";
        /// newProc.TpToothNum = "2";
        /// API.Appointments[1].Procedures.Add(newProc);
        /// </summary>
        List<ApptProcedureInfo> Procedures
        {
            get;
            set;
        }

        /// <summary>
        /// New patient address id, see AddressID
        /// </summary>
        int NewPatient_AddressID
        {
            get;
            set;
        }

        /// <summary>
        /// Auto_update_cc => auto_update_cc
        /// </summary>
        bool Auto_update_cc
        {
            get;
            set;
        }

        /// <summary>
        /// NewPatientInfo => newpatient_*
        /// </summary>
        NewPatientInfo NewPatientInfo
        {
            get;
            set;
        }

        /// <summary>
        /// Amount_set => amount_set
        /// </summary>
        bool Amount_Set
        {
            get;
            set;
        }

        /// <summary>
        /// Ref_By_Type => ref_by_type
        /// </summary>
        EApptRefferalType Ref_by_type
        {
            get;
            set;
        }

        /// <summary>
        /// Ref_id => ref_id
        /// </summary>
        int Ref_id
        {
            get;
            set;
        }

        /// <summary>
        /// Lab_case_appt => lab_case_appt
        /// </summary>
        bool Lab_case_appt
        {
            get;
            set;
        }

        /// <summary>
        /// Create_date => create_date
        /// </summary>
        DateTime Create_date
        {
            get;
        }

        /// <summary>
        /// Created_by_user => created_by_user
        /// </summary>
        string Created_by_user
        {
            get;
            set;
        }

        /// <summary>
        /// OnPinboard
        /// true = goes on pinboard
        /// false = does not go on pinboard
        /// </summary>
        bool OnPinboard
        {
            get;
            set;
        }

        /// <summary>
        /// Origin_Date => origin_Date
        /// </summary>
        DateTime Origin_Date
        {
            get;
        }

        /// <summary>
        /// Origin_TimeHr => origin_TimeHr
        /// </summary>
        byte Origin_TimeHr
        {
            get;
        }

        /// <summary>
        /// Origin_TimeMin => origin_TimeMin
        /// </summary>
        byte Origin_TimeMin
        {
            get;
        }

        /// <summary>
        /// Returns the appointment data in XML format
        /// </summary>
        /// <returns>XML version of the appt data</returns>
        string ToXML();

        /// <summary>
        /// Sets the appointment data to a user defined value, using an XML format
        /// 
        /// Generally only used when creating an appointment using the appointment API
        /// </summary>
        /// <param name="xml">The XML to use for creating/filling the appointment data</param>
        IRallatoAppointment FromXML(string xml);

        /// <summary>
        /// Saves the appointment data, call after creating a new appointment or updating an existing appointment
        /// </summary>
        /// <returns>True on success, false on failure</returns>
        bool Save(string note = null);

        /// <summary>
        /// Updates the status of the appointment
        /// </summary>
        /// <param name="_status_id">Desired status ID to update the appt to</param>
        bool UpdateStatus(byte _status_id);
    }
}
