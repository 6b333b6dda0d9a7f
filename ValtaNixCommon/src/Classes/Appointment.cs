/*
 * Wraps a v_Appointment record so callers can read and edit an appointment through
 * IRallatoAppointment, with most properties passing straight through to the record. The related
 * patient, provider, staff and note objects are fetched lazily on first access. They use one
 * connection that the instance creates when first needed and then reuses, and Save writes through
 * that same connection. UpdateStatus instead opens its own fresh connection, calls a stored
 * procedure, and updates the in-memory status only after that call succeeds. ToXML and FromXML
 * convert between this wrapper and the record's XML form.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValtaNix.Common.Interfaces;
using ValtaNix.Common.Exceptions;
using Rallato.PORep.ViewBasedClasses;
using Rallato.Common;
using Rallato.Common.Appointment;
using Rallato.Persist.Core;
using Rallato.Persist;
using Rallato.Common.Referral;

namespace ValtaNix.Common.Classes
{
    internal class Appointment : IRallatoAppointment
    {
        /// <summary>
        /// Never null after construction: a null record passed in is replaced by a new
        /// v_Appointment(0), so every pass-through property can dereference it.
        /// </summary>
        private v_Appointment _appointment;
        /// <summary>
        /// Created the first time Patient, Provider, Staff, Note or Save needs the database, then
        /// shared by all of them for the rest of the instance's life; UpdateStatus does not use it.
        /// </summary>
        private Connection _connection;
        /// <summary>
        /// Caches for the lazy navigation properties; each stays null until a lookup returns a
        /// record, so a failed lookup is retried on the next read.
        /// </summary>
        Patient _patient;
        Provider _provider;
        Staff _staff;
        Note_Appointment _note;

        /// <summary>
        /// A null argument yields a wrapper over v_Appointment(0) instead of failing, so an
        /// instance built from null can still be filled in through the setters and saved.
        /// </summary>
        public Appointment(v_Appointment appt)
        {
            _appointment = appt;

            if (appt == null)
            {
                _appointment = new v_Appointment(0);
            }
        }

        #region IRallatoAppointment Members
        
        /// <summary>
        /// Like Patient_guid, Broken_date, Create_date and the Origin_ values, this has no setter,
        /// so it cannot be changed through this wrapper.
        /// </summary>
        public DateTime Modified_Time_Stamp
        {
            get { return _appointment.Modified_time_stamp; }
        }
        
        public int Appointment_id
        {
            get { return _appointment.Appointment_id; }
            set { _appointment.Appointment_id = value; }
        }

        public DateTime Appointment_date
        {
            get { return _appointment.Appointment_date; }
            set { _appointment.Appointment_date = value; }
        }

        public string Operatory_id
        {
            get { return _appointment.Operatory_id; }
            set { _appointment.Operatory_id = value; }
        }

        public string Provider_id
        {
            get { return _appointment.Provider_id; }
            set { _appointment.Provider_id = value; }
        }

        public int Patient_id
        {
            get { return _appointment.Patient_id; }
            set { _appointment.Patient_id = value; }
        }

        public string Patient_guid
        {
            get { return _appointment.Patient_guid; }
        }

        public string Patient_name
        {
            get { return _appointment.Patient_name; }
            set { _appointment.Patient_name = value; }
        }

        public string Patient_phone
        {
            get { return _appointment.Patient_phone; }
            set { _appointment.Patient_phone = value; }
        }

        public short Length
        {
            get { return _appointment.Length; }
            set { _appointment.Length = value; }
        }

        public string Reason
        {
            get { return _appointment.Reason; }
            set { _appointment.Reason = value; }
        }

        public byte Start_hour
        {
            get { return _appointment.Start_hour; }
            set { _appointment.Start_hour = value; }
        }

        public byte Start_minute
        {
            get { return _appointment.Start_minute; }
            set { _appointment.Start_minute = value; }
        }

        public byte Status_id
        {
            get { return _appointment.Status_id; }
            set { _appointment.Status_id = value; }
        }

        /// <summary>
        /// Maps to the record's Amount_dec field; the separate Amount_Set flag is not touched when
        /// Amount is assigned.
        /// </summary>
        public decimal Amount
        {
            get { return _appointment.Amount_dec; }
            set { _appointment.Amount_dec = value; }
        }

        public bool Appt_broken
        {
            get { return _appointment.Appt_broken_class; }
            set { _appointment.Appt_broken_class = value; }
        }

        public DateTime Broken_date
        {
            get { return _appointment.Broken_date; }
        }

        public EApptScheduleFlags ApptScheduleType
        {
            get { return _appointment.Appt_flag; }
            set { _appointment.Appt_flag = value; }
        }

        public bool Auto_update_cc
        {
            get { return _appointment.Auto_update_cc_bool; }
            set { _appointment.Auto_update_cc_bool = value; }
        }

        public EApptRefferalType Ref_by_type
        {
            get { return _appointment.Ref_by_type; }
            set { _appointment.Ref_by_type = value; }
        }

        public int Ref_id
        {
            get { return _appointment.Ref_id; }
            set { _appointment.Ref_id = value; }
        }

        public bool Lab_case_appt
        {
            get { return _appointment.Lab_case_appt; }
            set { _appointment.Lab_case_appt = value; }
        }

        public DateTime Create_date
        {
            get { return _appointment.Create_date; }
        }

        public string Created_by_user
        {
            get { return _appointment.Created_by_user; }
            set { _appointment.Created_by_user = value; }
        }

        public bool OnPinboard
        {
            get { return _appointment.Pinboard_bool; }
            set { _appointment.Pinboard_bool = value; }
        }

        public string Additional_provider_id
        {
            get { return _appointment.Additional_provider_id; }
            set { _appointment.Additional_provider_id = value; }
        }

        public string Staff_id
        {
            get { return _appointment.Staff_id; }
            set { _appointment.Staff_id = value; }
        }

        public string Time_Pattern
        {
            get { return _appointment.Time_Pattern; }
            set { _appointment.Time_Pattern = value; }
        }

        public byte ProductionType
        {
            get { return _appointment.ProductionType; }
            set { _appointment.ProductionType = value; }
        }

        public int NewPatient_AddressID
        {
            get { return _appointment.NewPatient_AddressID; }
            set { _appointment.NewPatient_AddressID = value; }
        }

        public bool Amount_Set
        {
            get { return _appointment.AmountSet_bool; }
            set { _appointment.AmountSet_bool = value; }
        }

        public DateTime Origin_Date
        {
            get { return _appointment.Origin_Date; }
        }

        public byte Origin_TimeHr
        {
            get { return _appointment.Origin_Start_hour; }
        }

        public byte Origin_TimeMin
        {
            get { return _appointment.Origin_Start_minute; }
        }

        public List<ApptFollowupReason> FollowupList
        {
            get 
            {
                return _appointment.FollowupList;
            }
            set
            {
                _appointment.FollowupList = value;
            }
        }

        public List<ApptProcedureInfo> Procedures
        {
            get 
            {
                return _appointment.Procedures;
            }
            set
            {
                _appointment.Procedures = value;
            }
        }

        public NewPatientInfo NewPatientInfo
        {
            get 
            {
                return _appointment.NewPatientInfo;
            }
            set
            {
                _appointment.NewPatientInfo = value;
            }
        }

        /// <summary>
        /// Returns null without a query when Patient_id is 0. Otherwise the first read loads
        /// v_Patient by id and caches the wrapper; after that the cached patient is returned even
        /// if Patient_id is later changed, and a missing record leaves the cache empty so later
        /// reads query again.
        /// </summary>
        public IRallatoPatient Patient
        {
            get 
            {
                if (_patient == null && Patient_id != 0)
                {
                    if (_connection == null)
                    {
                        _connection = new Manager().CreateConnection();
                    }

                    v_Patient p = (v_Patient)_connection.GetEntity<v_Patient>(Patient_id);
                    if (p != null)
                    {
                        _patient = new Patient(p);
                    }
                }
                return _patient;
            }
        }

        /// <summary>
        /// Same lazy pattern as Patient, keyed on the string Provider_id; a null, empty or
        /// whitespace id skips the query and returns null, or the provider already cached.
        /// </summary>
        public IRallatoProvider Provider
        {
            get 
            {
                if (_provider == null && !String.IsNullOrWhiteSpace(Provider_id))
                {
                    if (_connection == null)
                    {
                        _connection = new Manager().CreateConnection();
                    }

                    v_Provider p = (v_Provider)_connection.GetEntity<v_Provider>(Provider_id);
                    if (p != null)
                    {
                        _provider = new Provider(p);
                    }
                }
                return _provider;
            }
        }

        /// <summary>
        /// Same lazy pattern again, keyed on Staff_id; once a staff member is cached it is returned
        /// regardless of later changes to Staff_id.
        /// </summary>
        public IRallatoStaff Staff
        {
            get 
            {
                if (_staff == null && !String.IsNullOrWhiteSpace(Staff_id))
                {
                    if (_connection == null)
                    {
                        _connection = new Manager().CreateConnection();
                    }

                    v_Staff s = (v_Staff)_connection.GetEntity<v_Staff>(Staff_id);
                    if (s != null)
                    {
                        _staff = new Staff(s);
                    }
                }
                return _staff;
            }
        }

        /// <summary>
        /// Unlike the other navigation properties there is no id check: the lookup runs with
        /// whatever Appointment_id holds, including 0, and the result is cached only when a record
        /// is found.
        /// </summary>
        public IRallatoNote Note
        {
            get
            {
                if (_note == null)
                {
                    if (_connection == null)
                    {
                        _connection = new Manager().CreateConnection();
                    }

                    vNoteRec_Appt n = (vNoteRec_Appt)_connection.GetEntity<vNoteRec_Appt>(Appointment_id);
                    if (n != null)
                    {
                        _note = new Note_Appointment(n);
                    }
                }
                return _note;
            }
        }

        public string ToXML()
        {
            return _appointment.GenerateXML();
        }

        /// <summary>
        /// Does not alter this instance: it parses the XML into a new record and returns a fresh
        /// wrapper with empty caches and no connection.
        /// </summary>
        public IRallatoAppointment FromXML(string xml)
        {
            return new Appointment(Persistent.FromXML<v_Appointment>(xml));
        }

        /// <summary>
        /// Returns true without touching the database when the new status equals the current one,
        /// e.g. with Status_id 3, UpdateStatus(3) is a no-op. Otherwise it validates, runs the
        /// stored procedure and copies the status into the record only after the call succeeds;
        /// every failure is raised as an exception, so the return value is always true.
        /// </summary>
        public bool UpdateStatus(byte _status_id)
        {
            if (_status_id != _appointment.Status_id)
            {

                #region Data Presence Check
                // Checked only on the change path, so an appointment with id 0 passes when the
                // requested status is unchanged.
                if (Appointment_id == 0)
                {
                    throw new InvalidAppointmentIDException();
                }

                // UseDefault and Any are rejected as target statuses before any connection is
                // opened.
                if (_status_id == (byte)EStatus.UseDefault ||
                    _status_id == (byte)EStatus.Any)
                {
                    throw new InvalidAppointmentStatusIDException();
                }
                #endregion  Data Presence Check

                #region Update Status
                // A new connection, separate from _connection, is used for the status call.
                Manager mgr = new Manager();
                Connection conn = mgr.CreateConnection();
                System.Data.IDbCommand cmd = conn.CreateCommand();
                // The original state is remembered so the finally block closes the connection only
                // if this method opened it.
                System.Data.ConnectionState connectionState = cmd.Connection.State;
                if (connectionState == System.Data.ConnectionState.Closed)
                {
                    cmd.Connection.Open();
                }

                // Both arguments are numeric; for appointment 42 and status 5 the text becomes
                // call admin.sp_setappointmentstatus(42, 5).
                cmd.CommandText = String.Format("call admin.sp_setappointmentstatus({0}, {1})", Appointment_id, _status_id);
                System.Data.IDataReader dataReader = null;
                try
                {
                    // The reader is only opened and disposed and no rows are read; reaching the
                    // inner line means the procedure ran without error, which is the condition for
                    // updating the cached status.
                    using (dataReader = cmd.ExecuteReader())
                    {
                        _appointment.Status_id = _status_id;
                    }
                }
                catch (System.Exception e)
                {
                    // Database errors are recognised by codes embedded in the exception message
                    // and translated to the library's own exception types; any other error is
                    // rethrown.
                    if (e.Message.Contains(" - 51701"))
                    {
                        throw new DatabaseLockedException();
                    }
                    else if (e.Message.Contains(" - 51601"))
                    {
                        throw new InvalidAppointmentIDException();
                    }
                    else if (e.Message.Contains(" - 51602"))
                    {
                        throw new InvalidAppointmentStatusIDException();
                    }
                    else
                    {
                        throw e;
                    }

                }
                finally
                {
                    // dataReader stays null if ExecuteReader threw, so the check avoids closing a
                    // reader that was never created.
                    if (dataReader != null)
                    {
                        dataReader.Close();
                    }
                    if (connectionState == System.Data.ConnectionState.Closed)
                    {
                        cmd.Connection.Close();
                    }

                    // The command is disposed in every case, after the connection has been
                    // handled.
                    cmd.Dispose();
                }
                #endregion Update Status
            }


            return true;
        }

        /// <summary>
        /// Reuses the shared lazy connection, the same one earlier navigation lookups used; the
        /// optional note and that connection go to the record's Save, whose result is returned as
        /// is.
        /// </summary>
        public bool Save(string note = null)
        {
            if (_connection == null)
            {
                _connection = new Manager().CreateConnection();
            }
            return _appointment.Save(note, _connection);
        }
        #endregion
    }
}
