/*
 * Wraps one patient view record as the patient interface. Plain properties read the record
 * directly, while related objects such as the next appointment, providers, insurance and employer
 * are fetched on first read through one shared persistence connection and cached in fields. That
 * connection is created lazily by ValidateConnectionAvailable, which every database path calls
 * before use. LoadByID and LoadByGuid swap in a new record and reset most caches so later reads
 * fetch again. The command methods run stored procedures with positional parameters, open the
 * connection only if it was closed, and close it again only in that case, so a connection the
 * caller already opened stays open.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Rallato.Common.Patient;
using Rallato.PORep.ViewBasedClasses;
using ValtaNix.Common.Interfaces;
using System.Data.SqlClient;
using System.Data;
using Rallato.Common.Misc;
using Rallato.Persist.Core;

namespace ValtaNix.Common.Classes
{
    class Patient : IRallatoPatient
    {
        /// <summary>
        /// Set by the constructor or replaced by LoadByID or LoadByGuid. Replacing it clears the
        /// cached related objects of the earlier patient.
        /// </summary>
        private v_Patient _patient;

        // Persist variables for dynamic data requests
        private Rallato.Persist.Core.Connection _connection;

        // cached values
        private int _nextApptID;
        /// <summary>
        /// Date and time of the appointment held in _nextApptID, built by GetNextApptData; it is
        /// read only while that ID is nonzero.
        /// </summary>
        private DateTime _nextApptDateTime;
        private bool _nextApptChecked;
        private IRallatoAppointment _nextappt;
        /// <summary>
        /// Primary and secondary provider wrappers, built on the first read of PrimaryProvider and
        /// SecondaryProvider and cleared by ClearCachedValues.
        /// </summary>
        private Provider _prov1;
        private Provider _prov2;
        IRallatoPatient _guarantor;
        /// <summary>
        /// Insured records fetched by the insurance getters as the first step of their two-step
        /// lookup; each one holds the plan id used for the second step.
        /// </summary>
        v_InsuredRec _pri_dental_insured_rec;
        v_InsuredRec _sec_dental_insured_rec;
        v_InsuredRec _pri_medical_insured_rec;
        v_InsuredRec _sec_medical_insured_rec;
        /// <summary>
        /// Insurance wrappers returned by the four insurance getters; while one is null and its
        /// insured id is nonzero, the lookup runs again on the next read.
        /// </summary>
        IRallatoInsurance _pri_dental_ins;
        IRallatoInsurance _sec_dental_ins;
        IRallatoInsurance _pri_medical_ins;
        IRallatoInsurance _sec_medical_ins;
        /// <summary>
        /// Employer wrapper cached by EmployedBy.
        /// </summary>
        IRallatoEmployer _employer;

        //!\Brief Does create and populate based on lazy loading needs
        private void ValidateConnectionAvailable()
        {
            // The connection is created once on first use and reused by every later database call
            // in this class, so all lazy getters and command methods share one connection object.
            if (_connection == null)
            {
                _connection = new Rallato.Persist.Core.Manager().CreateConnection();
            }
        }

        public int PatID
        {
            get
            {
                return _patient.Patient_id;
            }
        }

        public string GUID
        {
            get
            {
                return _patient.Patient_guid;
            }
        }

        public string LastName
        {
            get
            {
                return _patient.Last_name;
            }
        }

        public string FirstName
        {
            get
            {
                return _patient.First_name;
            }
        }

        public string MI
        {
            get
            {
                return _patient.Mi;
            }
        }

        public string PreferredName
        {
            get
            {
                return _patient.Preferred_name;
            }
        }

        public string Salutation
        {
            get
            {
                return _patient.Salutation;
            }
        }

        public string Title
        {
            get
            {
                return _patient.Title;
            }
        }

        public int GuarID
        {
            get
            {
                return _patient.Guar_id;
            }
        }

        public string GuarGUID
        {
            get
            {
                return _patient.Guar_guid;
            }
        }

        public string Address_Line1
        {
            get
            {
                return _patient.Address_line1;
            }
        }

        public string Address_Line2
        {
            get
            {
                return _patient.Address_line2;
            }
        }

        public string City
        {
            get
            {
                return _patient.City;
            }
        }

        public string State
        {
            get
            {
                return _patient.State;
            }
        }

        public string Zipcode
        {
            get
            {
                return _patient.Zipcode;
            }
        }

        public string HomePhone
        {
            get
            {
                return _patient.Home_phone;
            }
        }

        public string WorkPhone
        {
            get
            {
                return _patient.Work_phone;
            }
        }

        public string WorkExt
        {
            get
            {
                return _patient.Work_ext;
            }
        }

        public string OtherPhone
        {
            get
            {
                return _patient.Other_phone;
            }
        }

        public string MobilePhone
        {
            get
            {
                return _patient.Mobile_phone;
            }
        }

        public string ChartNum
        {
            get
            {
                return _patient.Chart_num;
            }
        }

        public string SSN
        {
            get
            {
                return _patient.Social_sec_num;
            }
        }

        public string PriProviderID
        {
            get
            {
                return _patient.Pri_provider_id;
            }
        }

        public string PriProviderLastName
        {
            get
            {
                return _patient.Pri_provider_last_name;
            }
        }

        public string PriProviderFirstName
        {
            get
            {
                return _patient.Pri_provider_first_name;
            }
        }

        public string SecProviderID
        {
            get
            {
                return _patient.Sec_provider_id;
            }
        }

        public string SecProviderLastName
        {
            get
            {
                return _patient.Sec_provider_last_name;
            }
        }

        public string SecProviderFirstName
        {
            get
            {
                return _patient.Sec_provider_first_name;
            }
        }

        public int Gender
        {
            get
            {
                // Gender and GenderEnum read the same field, one as the raw integer and one as the
                // typed enum; Status and StatusEnum follow the same pattern.
                return (int)_patient.Gender;
            }
        }

        public ESex GenderEnum
        {
            get
            {
                return _patient.Gender;
            }
        }

        public int Status
        {
            get
            {
                return (int)_patient.Status;
            }
        }

        public EPatientStatus StatusEnum
        {
            get
            {
                return _patient.Status;
            }
        }

        public DateTime BirthDate
        {
            get
            {
                return _patient.Birth_date;
            }
        }

        public DateTime FirstVisitDate
        {
            get
            {
                return _patient.First_visit_date;
            }
        }

        public DateTime LastVisitDate
        {
            get
            {
                return _patient.Last_visit_date;
            }
        }

        public DateTime LastMissedAppt
        {
            get
            {
                return _patient.Last_missed_appointment;
            }
        }

        public int NumberOfMissedAppts
        {
            get
            {
                return _patient.Num_of_missed_appointments;
            }
        }

        public string Email
        {
            get
            {
                return _patient.Email;
            }
        }

        public string Fax
        {
            get
            {
                return _patient.Fax;
            }
        }

        public string Note
        {
            get
            {
                return _patient.Note;
            }
        }

        public string GuarNote
        {
            get
            {
                return _patient.GuarantorNote;
            }
        }

        public byte PrivacyFlags
        {
            get { return (byte)_patient.Privacy_flags; }
        }

        public int EmployerID
        {
            get
            {
                return _patient.Employer_id;
            }
        }

        public int PriDentalInsuredID
        {
            get
            {
                return _patient.Primdentalinsuredid;
            }
        }

        public int PriMedicalInsuredID
        {
            get
            {
                return _patient.Primmedicalinsuredid;
            }
        }

        public int SecDentalInsuredID
        {
            get
            {
                return _patient.Secdentalinsuredid;
            }
        }

        public int SecMedicalInsuredID
        {
            get
            {
                return _patient.Secmedicalinsuredid;
            }
        }

        public string DriversLicense
        {
            get
            {
                return _patient.Driverslicense;
            }
        }

        public int NextApptID
        {
            get
            {
                // A zero ID means nothing is cached yet, so the stored procedure runs; when it
                // finds no appointment the ID stays 0 and the next read queries again.
                if (_nextApptID == 0 && !_nextApptChecked)
                {
                    // The locals start at MinValue and 0, so an empty result leaves them unchanged
                    // and the cache stays unfilled.
                    DateTime _nextdt = DateTime.MinValue;
                    int _apptid = 0;
                    GetNextApptData(ref _nextdt, ref _apptid);
                    if (_apptid != 0)
                    {
                        _nextApptID = _apptid;
                        _nextApptDateTime = _nextdt;
                    }
                }
                
                return _nextApptID;
            }
        }

        public DateTime NextApptDate
        {
            get
            {
                // Reading NextApptID runs the lookup when needed, so _nextApptDateTime is filled
                // before it is returned; with no appointment the result is MinValue.
                if (NextApptID != 0)
                    return _nextApptDateTime;
                return DateTime.MinValue;
            }
        }

        public IRallatoAppointment NextAppt
        {
            get
            {
                // The appointment entity is fetched by the cached ID once; if it is not found,
                // _nextappt stays null and the fetch repeats on the next read.
                if (NextApptID != 0 && _nextappt == null)
                {
                    ValidateConnectionAvailable();

                    v_Appointment appt = (v_Appointment)_connection.GetEntity<v_Appointment>(NextApptID);
                    if (appt != null)
                    {
                        _nextappt = new Appointment(appt);
                    }
                }
                return _nextappt;
            }
        }

        public IRallatoProvider PrimaryProvider
        {
            get
            {
                // A null, empty or whitespace provider ID returns null with no query; otherwise
                // the provider is fetched once and cached.
                if (_prov1 == null && !string.IsNullOrWhiteSpace(PriProviderID))
                {
                    ValidateConnectionAvailable();

                    v_Provider prov = (v_Provider)_connection.GetEntity<v_Provider>(PriProviderID);
                    if (prov != null)
                    {
                        _prov1 = new Provider(prov);
                    }
                }
                return _prov1;
            }
        }

        public IRallatoProvider SecondaryProvider
        {
            get
            {
                // Same rule as PrimaryProvider, keyed on SecProviderID.
                if (_prov2 == null && !string.IsNullOrWhiteSpace(SecProviderID))
                {
                    ValidateConnectionAvailable();

                    v_Provider prov = (v_Provider)_connection.GetEntity<v_Provider>(SecProviderID);
                    if (prov != null)
                    {
                        _prov2 = new Provider(prov);
                    }
                }
                return _prov2;
            }
        }

        public IRallatoPatient Guarantor
        {
            get
            {
                // A patient whose GuarID equals PatID is their own guarantor, so this instance is
                // returned. Otherwise the guarantor record is fetched and wrapped in a new
                // Patient, and this instance is returned when no record is found.
                if (_guarantor == null && this.GuarID != this.PatID)
                {
                    ValidateConnectionAvailable();

                    v_Patient pat = (v_Patient)_connection.GetEntity<v_Patient>(this.GuarID);
                    if (pat != null)
                    {
                        return new Patient(pat);
                    }
                    else
                        return this;
                }
                else
                    return this;
            }
        }

        /// <summary>
        /// Fills date and apptid from the next-appointment stored procedure, keyed by patient GUID;
        /// the ref arguments keep their incoming values when no row comes back.
        /// </summary>
        private void GetNextApptData(ref DateTime date, ref int apptid)
        {
            // The single ? is a positional placeholder filled by the one parameter added below.
            string sql = "call admin.sp_getpatientnextapptdatetime(?)";

            ValidateConnectionAvailable();
            IDbCommand cmd = _connection.CreateCommand();
            // The state is captured before opening so that the finally block closes the connection
            // only if this method opened it.
            ConnectionState connectionState = cmd.Connection.State;
            if (cmd.Connection.State == ConnectionState.Closed)
                cmd.Connection.Open();

            cmd.CommandText = sql;
            IDataParameter guid = cmd.CreateParameter();
            // A null GUID is sent as an empty string.
            guid.Value = _patient.Patient_guid ?? "";
            cmd.Parameters.Add(guid);
            IDataReader r = null;
            try
            {
                r = cmd.ExecuteReader();
                using (r)
                {
                    // Each row overwrites both outputs, so when several rows come back the last
                    // one read wins.
                    while (r.Read())
                    {
                        // Columns are parsed from their string form, so a DBNull value becomes an
                        // empty string and int.Parse throws FormatException.
                        apptid = int.Parse(r["apptid"].ToString());
                        // The stored date is moved forward by the separate hour and minute
                        // columns: with time_hour 14 and time_minute 30, a date at midnight
                        // becomes 14:30 on that day.
                        date = (DateTime)r["next_appointment_date"];
                        date = date.AddHours(int.Parse(r["time_hour"].ToString()));
                        date = date.AddMinutes(int.Parse(r["time_minute"].ToString()));
                    }
                }
            }
            finally
            {
                // Cleanup runs whether or not the read throws, and any exception still reaches the
                // caller.
                if (r != null)
                    r.Close();
                if (connectionState == ConnectionState.Closed)
                    cmd.Connection.Close();
                if (cmd != null)
                    cmd.Dispose();
            }
        }

        /// <summary>
        /// Runs a new query on every read and is not cached. The cutoff is today's date, so earlier
        /// appointments on the current day are still returned when the stored date has no time
        /// part.
        /// </summary>
        public List<IRallatoAppointment> FutureAppointments
        {
            get
            {
                // The list is created before the query, so an empty result gives an empty list and
                // never null.
                List<IRallatoAppointment> list = new List<IRallatoAppointment>();

                ValidateConnectionAvailable();

                // The base select comes from the persistence layer for v_Appointment, and the
                // filter is appended with positional placeholders that the two parameters below
                // fill in order.
                string sql = _connection.GenerateBaseSelectStatementStringForAdhocQuery<v_Appointment>();
                sql += " where appointment_date >= ? and patient_id = ?";

                SPParamTuple[] param = new SPParamTuple[2];
                param[0] = new SPParamTuple("@appointment_date", DateTime.Today);
                param[1] = new SPParamTuple("@patient_id", this.PatID);

                Rallato.Persist.EntityCollection<v_Appointment> appts = _connection.ExecuteSQLQuerySelect<v_Appointment>(sql, param);

                foreach (v_Appointment appt in appts)
                {
                    list.Add(new Appointment(appt));
                }
                return list;
            }
        }

        public IRallatoInsurance PrimaryDentalInsurance
        {
            get
            {
                // A zero insured ID means no coverage and returns null with no query. Otherwise
                // the insured record is fetched by ID, then its plan by Ins_plan_id, and the plan
                // is wrapped in InsuranceCarrier and cached.
                if (this.PriDentalInsuredID != 0 && _pri_dental_ins == null)
                {
                    ValidateConnectionAvailable();

                    _pri_dental_insured_rec = (v_InsuredRec)_connection.GetEntity<v_InsuredRec>(PriDentalInsuredID);
                    // The insured-record field holds whatever the fetch returned, null included;
                    // when it is null the wrapper stays null and the lookup repeats on the next
                    // read.
                    if (_pri_dental_insured_rec != null)
                    {
                        v_InsurancePlan recs = (v_InsurancePlan)_connection.GetEntity<v_InsurancePlan>(_pri_dental_insured_rec.Ins_plan_id);
                        _pri_dental_ins = new InsuranceCarrier(recs);
                    }
                }
                return _pri_dental_ins;
            }
        }

        public IRallatoInsurance SecondaryDentalInsurance
        {
            get
            {
                // Same two-step lookup as PrimaryDentalInsurance, keyed on SecDentalInsuredID.
                if (this.SecDentalInsuredID != 0 && _sec_dental_ins == null)
                {
                    ValidateConnectionAvailable();

                    _sec_dental_insured_rec = (v_InsuredRec)_connection.GetEntity<v_InsuredRec>(SecDentalInsuredID);
                    if (_sec_dental_insured_rec != null)
                    {
                        v_InsurancePlan recs = (v_InsurancePlan)_connection.GetEntity<v_InsurancePlan>(_sec_dental_insured_rec.Ins_plan_id);
                        _sec_dental_ins = new InsuranceCarrier(recs);
                    }
                }
                return _sec_dental_ins;
            }
        }

        public IRallatoInsurance PrimaryMedicalInsurance
        {
            get
            {
                // Same two-step lookup as PrimaryDentalInsurance, keyed on PriMedicalInsuredID.
                if (this.PriMedicalInsuredID != 0 && _pri_medical_ins == null)
                {
                    ValidateConnectionAvailable();

                    _pri_medical_insured_rec = (v_InsuredRec)_connection.GetEntity<v_InsuredRec>(PriMedicalInsuredID);
                    if (_pri_medical_insured_rec != null)
                    {
                        v_InsurancePlan recs = (v_InsurancePlan)_connection.GetEntity<v_InsurancePlan>(_pri_medical_insured_rec.Ins_plan_id);
                        _pri_medical_ins = new InsuranceCarrier(recs);
                    }
                }
                return _pri_medical_ins;
            }
        }

        public IRallatoInsurance SecondaryMedicalInsurance
        {
            get
            {
                // Same two-step lookup as PrimaryDentalInsurance, keyed on SecMedicalInsuredID.
                if (this.SecMedicalInsuredID != 0 && _sec_medical_ins == null)
                {
                    ValidateConnectionAvailable();

                    _sec_medical_insured_rec = (v_InsuredRec)_connection.GetEntity<v_InsuredRec>(SecMedicalInsuredID);
                    if (_sec_medical_insured_rec != null)
                    {
                        v_InsurancePlan recs = (v_InsurancePlan)_connection.GetEntity<v_InsurancePlan>(_sec_medical_insured_rec.Ins_plan_id);
                        _sec_medical_ins = new InsuranceCarrier(recs);
                    }
                }
                return _sec_medical_ins;
            }
        }

        public IRallatoEmployer EmployedBy
        {
            get 
            {
                // A zero EmployerID returns null without a query; a found employer is wrapped and
                // cached, and a missing one is looked up again on the next read.
                if (EmployerID != 0 && _employer == null)
                {
                    ValidateConnectionAvailable();

                    v_Employer emp = (v_Employer)_connection.GetEntity<v_Employer>(EmployerID);
                    if (emp != null)
                    {
                        _employer = new Employer(emp);
                    }
                }
                return _employer; 
            }
        }

        /// <summary>
        /// Replaces the patient record and clears the cached next appointment, provider, insurance
        /// and employer values, so they are read again for the new patient.
        /// </summary>
        public void LoadByID(int ID)
        {
            _patient = new v_Patient(ID);
            ClearCachedValues();
        }

        /// <summary>
        /// Same as LoadByID but builds the record from the GUID.
        /// </summary>
        public void LoadByGuid(string GUID)
        {
            _patient = new v_Patient(GUID);
            ClearCachedValues();
        }

        /// <summary>
        /// The connection is kept and reused for the new patient; only the wrappers and the
        /// next-appointment ID are reset.
        /// </summary>
        private void ClearCachedValues()
        {
            _nextApptID = 0;
            _nextappt = null;
            _prov1 = _prov2 = null;
            _pri_dental_ins = _sec_dental_ins = _pri_medical_ins = _sec_medical_ins = null;
            _employer = null;
        }

        /// <summary>
        /// Takes a record that is already loaded; no query runs until a lazy property or command
        /// method is used.
        /// </summary>
        public Patient(v_Patient rec)
        {
            _patient = rec;
        }

        public string FormatName_LFM
        {
            get
            {
                string res = "";
                // Builds "Last, First" and adds the middle initial after a space when MI is not
                // null: Doe, Jane and Q give "Doe, Jane Q", and an empty MI still adds the space,
                // giving "Doe, Jane ".
                res = String.Format("{0}, {1}", LastName, FirstName);
                if (MI != null)
                    res = String.Format("{0} {1}", res, MI);
                return res;
            }
        }

        /// <summary>
        /// A null or empty PreferredName gives FormatName_LFM alone.
        /// </summary>
        public string FormatName_LFMP
        {
            get
            {
                // With MI Q and PreferredName Janie this gives "Doe, Jane Q (Janie)".
                if (!String.IsNullOrEmpty(PreferredName))
                {
                    return String.Format("{0} ({1})", FormatName_LFM, PreferredName);
                }
                else
                {
                    return FormatName_LFM;
                }
            }
        }

        /// <summary>
        /// Appends a note to the front of the current note
        /// Note has a max length of 3999, anything greater will truncate the note
        /// </summary>
        /// <param name="text"></param>
        /// <returns></returns>
        public bool AppendPatientNote(string text)
        {
            bool success = false;
            // A null text throws NullReferenceException here, before any database call.
            if (text.Length > 3999)
                // note has a limit of 3999
                text = text.Substring(0, 3999);

            // Two positional placeholders, filled in order by the GUID and then the text.
            string sql = "call admin.sp_appendpatientnote(?, ?)";

            ValidateConnectionAvailable();
            IDbCommand cmd = _connection.CreateCommand();
            ConnectionState connectionState = cmd.Connection.State;
            if (cmd.Connection.State == ConnectionState.Closed)
                cmd.Connection.Open();

            cmd.CommandText = sql;
            IDataParameter guidParam = cmd.CreateParameter();
            IDataParameter textParam = cmd.CreateParameter();
            guidParam.Value = GUID ?? "";
            textParam.Value = text;
            cmd.Parameters.Add(guidParam);
            cmd.Parameters.Add(textParam);
            IDataReader r = null;
            try
            {
                // Success means only that the procedure ran without throwing; any result rows are
                // not read.
                using (r = cmd.ExecuteReader())
                {
                    success = true;
                }
            }
            catch (Exception)
            {
                // Any failure of the append call falls back to the add-note procedure. The first
                // command is cleaned up, and a fresh one is built that reopens the connection if
                // it was closed.
                if (r != null)
                    r.Close();

                if (connectionState == ConnectionState.Closed)
                    cmd.Connection.Close();
                cmd.Dispose();

                cmd = _connection.CreateCommand();
                connectionState = cmd.Connection.State;
                if (connectionState == ConnectionState.Closed)
                    cmd.Connection.Open();
                try
                {
                    sql = "call admin.sp_addpatientnote(?, ?)";
                    cmd.CommandText = sql;
                    guidParam = cmd.CreateParameter();
                    textParam = cmd.CreateParameter();
                    guidParam.Value = GUID ?? "";
                    // The fallback strips leading and trailing carriage returns and line feeds
                    // from the text before adding it.
                    textParam.Value = text.Trim('\r', '\n');
                    cmd.Parameters.Add(guidParam);
                    cmd.Parameters.Add(textParam);
                    using (r = cmd.ExecuteReader())
                    {
                        success = true;
                    }
                }
                catch (Exception e)
                {
                    // An error from the fallback call reaches the caller instead of returning
                    // false.
                    throw e;
                }
            }
            finally
            {
                // Runs on every path and closes the connection only if this method opened it.
                if (r != null)
                    r.Close();

                if (connectionState == ConnectionState.Closed)
                    cmd.Connection.Close();
            }
            return success;
        }

        /// <summary>
        /// Adds a note to the patient's journal
        /// </summary>
        /// <param name="type"></param>
        /// <param name="providerId"></param>
        /// <param name="contactDate"></param>
        /// <param name="contactDescription"></param>
        /// <param name="noteText"></param>
        /// <returns></returns>
        public bool AddOfficeJournalEntry(MiscEnums.EJournalContactType type, string providerId, DateTime contactDate, string contactDescription, string noteText)
        {
            // The enum is sent as its integer value.
            int _type = (int)type;
            bool res = false;

            ValidateConnectionAvailable();
            IDbCommand cmd = _connection.CreateCommand();
            ConnectionState connectionState = cmd.Connection.State;
            if (connectionState == ConnectionState.Closed)
                cmd.Connection.Open();

            cmd.CommandText = "call admin.sp_addpatientofficejournal(?, ?, ?, ?, ?, ?, ?)";
            // Seven positional values in placeholder order, with null strings sent as empty
            // strings. The date is split into a short date formatted for the current culture and a
            // 24-hour time, so 2:05:09 PM becomes "14:05:09".
            object[] values = new object[] { GUID ?? "", _type, providerId ?? "", contactDate.ToShortDateString(), contactDate.ToString("HH:mm:ss"), contactDescription ?? "", noteText ?? "" };
            foreach (object value in values)
            {
                IDataParameter prm = cmd.CreateParameter();
                prm.Value = value;
                cmd.Parameters.Add(prm);
            }
            
            IDataReader r = null;
            try
            {
                // True only once the procedure executes; failures reach the caller after the
                // finally block cleans up.
                using (r = cmd.ExecuteReader())
                {
                    res = true;
                }
            }
            finally
            {
                if (r != null)
                    r.Close();
                if (connectionState == ConnectionState.Closed)
                    cmd.Connection.Close();
                cmd.Dispose();
            }
            return res;
        }

        public IRallatoPatient CreateNewPatient(string fname, string lname, string provider, int linktoid)
        {
            Patient npat = null;

            ValidateConnectionAvailable();
            IDbCommand cmd = _connection.CreateCommand();
            ConnectionState connectionState = cmd.Connection.State;
            if (connectionState == ConnectionState.Closed)
                cmd.Connection.Open();

            // Four positional parameters in order: first name, last name, provider ID and the
            // link-to patient ID; unlike the other methods here, null strings are passed as given
            // and not replaced.
            cmd.CommandText = "Call admin.sp_createpatient(?, ?, ?, ?)";
            IDataParameter fnameParam = cmd.CreateParameter();
            IDataParameter lnameParam = cmd.CreateParameter();
            IDataParameter providerParam = cmd.CreateParameter();
            IDataParameter id = cmd.CreateParameter();
            fnameParam.Value = fname;
            lnameParam.Value = lname;
            providerParam.Value = provider;
            id.Value = linktoid;
            cmd.Parameters.Add(fnameParam);
            cmd.Parameters.Add(lnameParam);
            cmd.Parameters.Add(providerParam);
            cmd.Parameters.Add(id);

            IDataReader r = null;
            try
            {
                r = cmd.ExecuteReader();
                // The first column of the first row is taken as the new patient's key and fetched
                // as a v_Patient; if no row comes back the result stays null.
                if (r.Read())
                {
                    npat = new Patient(_connection.GetEntity<v_Patient>(r[0]));
                }
            }
            catch (Exception e)
            {
                // The error is written to the console and rethrown, so callers still see the
                // exception.
                System.Console.WriteLine("Error creating patient: " + e.Message);
                throw e;
            }

            // Reader and connection cleanup happens after the try block, on the success path.
            if (r != null)
            {
                r.Close();
                r.Dispose();
            }

            if (connectionState == ConnectionState.Closed)
                cmd.Connection.Close();
            cmd.Dispose();
            return npat;
        }

        public IRallatoPatient CreateNewPatientFromAppt(int apptid, int linktoid)
        {
            Patient npat = null;

            ValidateConnectionAvailable();
            IDbCommand cmd = _connection.CreateCommand();
            ConnectionState connectionState = cmd.Connection.State;
            if (connectionState == ConnectionState.Closed)
                cmd.Connection.Open();

            // Two positional parameters: the appointment ID, then the link-to patient ID.
            cmd.CommandText = "Call admin.sp_createpatientfromappt(?, ?)";
            IDataParameter apptParam = cmd.CreateParameter();
            IDataParameter linkParam = cmd.CreateParameter();
            apptParam.Value = apptid;
            linkParam.Value = linktoid;
            cmd.Parameters.Add(apptParam);
            cmd.Parameters.Add(linkParam);

            IDataReader r = null;
            try
            {
                r = cmd.ExecuteReader();
                // Same result handling as CreateNewPatient: the first column of the first row keys
                // the new patient, and no row returns null.
                if (r.Read())
                {
                    npat = new Patient(_connection.GetEntity<v_Patient>(r[0]));
                }
            }
            catch (Exception e)
            {
                System.Console.WriteLine("Error creating patient from appt: " + e.Message);
                throw e;
            }

            if (r != null)
            {
                r.Close();
                r.Dispose();
            }

            if (connectionState == ConnectionState.Closed)
                cmd.Connection.Close();
            cmd.Dispose();
            return npat;
        }
    }
}
