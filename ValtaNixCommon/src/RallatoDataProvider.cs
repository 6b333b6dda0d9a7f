/*
 * Wraps one Rallato connection and turns records from the persistence layer into the API's wrapper
 * objects behind IRallatoDataProvider. Each constructor builds a Manager and at once creates a
 * single Connection, which every method then shares; opening and closing it is left to
 * OpenConnection and CloseConnection. Read methods either fetch one record and wrap it, or fetch a
 * set and wrap each row. The generic LoadAll pair chooses the wrapper and record type from the
 * requested interface. Many reads catch exceptions and ask RepairConnection to close and reopen
 * the shared connection for two known error messages, then try again; the claim lookups and a few
 * others have no such handling. The two create methods hand patient creation to Patient.
 */
using System;
using System.Collections.Generic;

using Rallato.Persist;
using Rallato.Persist.Core;
using Rallato.Common;
using System.Data;

using ValtaNix.Common.Classes;
using ValtaNix.Common.Interfaces;

using Rallato.PORep.ViewBasedClasses;
using Rallato.PORep.eDex;



namespace ValtaNix.Common
{
    /// <summary>
    /// Holds one Manager and one Connection for its whole life. Every method works on the same
    /// _connection, so a close or reopen triggered by one call affects every other user of this
    /// instance.
    /// </summary>
    internal class RallatoDataProvider : IRallatoDataProvider
    {
        /// <summary>
        /// Set by whichever constructor runs and used only to create _connection.
        /// </summary>
        Manager _manager;
        /// <summary>
        /// Shared by all methods. RepairConnection closes and reopens this same object rather than
        /// replacing it, so commands handed out by CreateCommand stay tied to it.
        /// </summary>
        Connection _connection;

        #region constructors
        /// <summary>
        /// Uses Manager's parameterless constructor; the connection is created here but not opened.
        /// </summary>
        internal RallatoDataProvider()
        {
            _manager = new Manager();
            CreateConnection();
        }
        /// <summary>
        /// Credentials go straight to Manager; the connection is created but not opened.
        /// </summary>
        internal RallatoDataProvider(string username, string password)
        {
            _manager = new Manager(username, password);
            CreateConnection();
        }
        /// <summary>
        /// Calls the same two-string Manager constructor as the credentials overload, with the
        /// literal "CONNECT" as the first argument. Manager must therefore tell the two cases apart
        /// by value, not by overload.
        /// </summary>
        internal RallatoDataProvider(string connString)
        {
            _manager = new Manager("CONNECT", connString);
            CreateConnection();
        }
        #endregion
        /// <summary>
        /// Called last in each constructor because it needs _manager to be set already.
        /// </summary>
        private void CreateConnection()
        {
            _connection = _manager.CreateConnection();
        }
        #region data provider methods
        /// <summary>
        /// Opening is the caller's job. RepairConnection also closes and reopens this connection
        /// from inside catch blocks, so its state can change during any call that has repair
        /// handling.
        /// </summary>
        public void OpenConnection()
        {
            _connection.Open();
        }
        public void CloseConnection()
        {
            _connection.Close();
        }
        /// <summary>
        /// The command comes from the shared connection and runs with whatever state that
        /// connection is in when executed.
        /// </summary>
        public IDbCommand CreateCommand()
        {
            return _connection.CreateCommand();
        }
        /// <summary>
        /// This methods loads the entire entity collection from the Rallato.PORep entity dll and loads the entities to the appropriate API class.
        /// </summary>
        /// <typeparam name="I"></typeparam>
        /// <typeparam name="T"></typeparam>
        /// <typeparam name="Y"></typeparam>
        /// <param name="retry"></param>
        /// <returns></returns>
        public List<I> LoadAll<I, T, Y>(bool retry = true)
        {
            var list = new List<I>();
            try
            {
                Type t = typeof(T);

                // GetEntities reads the whole set of Y with no filter, so the list holds one
                // wrapper for every record the connection returns.
                EntityCollection<Y> ec = _connection.GetEntities<Y>();
                foreach (var item in ec)
                {
                    list.Add((I)Activator.CreateInstance(t, item));
                }
            }
            catch (Exception ex)
            {
                // Only the first attempt may repair and retry, because the recursive call passes
                // false; a failure on the second pass goes straight to the throw. Rows gathered
                // before the failure are dropped, since list is replaced by the retry's result.
                if (retry && RepairConnection(ex))
                {
                    list = LoadAll<I, T, Y>(false);
                }
                else
                {
                    // Reached for any error RepairConnection does not recognise, and for any error
                    // once retry is false.
                    throw ex;
                }
            }

            return list;
        }
        /// <summary>
        /// This method forces the API to reopen the connection
        /// </summary>
        /// <param name="e">Exception being caught, used to determine if this should force a repair of the connection</param>
        /// <returns>True if the connection was reopened</returns>
        private bool RepairConnection(Exception e)
        {
            // Matches on substrings of the message text only; the exception type is not checked,
            // so any exception whose message contains either phrase leads to a close and reopen.
            if (e.Message.Contains("ctorc-treeACE does not support nested transaction") ||
                e.Message.Contains("There is already an open DataReader associated with this Connection which must be closed first"))
            {
                // Close then Open resets the shared connection in place. If either call throws,
                // that exception leaves RepairConnection and replaces the original one inside the
                // caller's catch block.
                _connection.Close();
                _connection.Open();
                return true;
            }

            // False tells every caller to rethrow the exception it caught.
            return false;
        }
        /// <summary>
        /// Maps an API interface to its wrapper class and record type. For example,
        /// IRallatoPatient gives a list of Patient built from v_Patient rows. An interface with no
        /// mapping gets an empty list, not an exception, so a missing mapping fails silently.
        /// </summary>
        public List<T> LoadAll<T>()
        {
            // Each test compares the exact Type, so asking for a wrapper class such as Patient
            // instead of its interface matches no branch.
            Type t = typeof(T);
            if (t == typeof(IRallatoPatient))
            {
                // Each branch calls the three-type overload with retry left at true, so every
                // mapped type gets one repair attempt.
                return LoadAll<T, Patient,v_Patient>();
            }
            if (t == typeof(IRallatoEmployer))
            {
                return LoadAll<T, Employer, v_Employer>();
            }
            if (t == typeof(IRallatoInsurance))
            {
                // The names differ here: insurance wrappers are InsuranceCarrier objects built
                // from v_InsurancePlan records.
                return LoadAll<T, InsuranceCarrier, v_InsurancePlan>();
            }
            if (t == typeof(IRallatoProvider))
            {
                return LoadAll<T, Provider, v_Provider>();
            }
            if (t == typeof(IRallatoStaff))
            {
                return LoadAll<T, Staff, v_Staff>();
            }
            if (t == typeof(IRallatoReferral))
            {
                return LoadAll<T, Referral, v_Referral>();
            }
            if (t == typeof(IRallatoLab))
            {
                return LoadAll<T, Lab, v_Lab>();
            }
            if (t == typeof(IRallatoContactCategory))
            {
                // The contact-related interfaces read eDex record classes rather than v_ records.
                return LoadAll<T, eDexCategory, eDexCategoryRecord>();
            }
            if (t == typeof(IRallatoContact))
            {
                return LoadAll<T, eDexContact, eDexContactRecord>();
            }
            if (t == typeof(IRallatoExtendedNote))
            {
                return LoadAll<T, eDexNote, eDexNoteRecord>();
            }
            if (t == typeof(IRallatoNoteTemplate))
            {
                return LoadAll<T, eDexNoteTemplate, eDexNoteTemplateRecord>();
            }
            if (t == typeof(IRallatoAppointment))
            {
                return LoadAll<T, Appointment, v_Appointment>();
            }
            if (t == typeof(IRallatoDef_ApptStatus))
            {
                return LoadAll<T, DEF_ApptStatus, v_DEF_ApptStatus>();
            }
            if (t == typeof(IRallatoDef_Specialty))
            {
                return LoadAll<T, DEF_Specialty, v_DEF_Specialty>();
            }
            if (t == typeof(IRallatoClaims))
            {
                return LoadAll<T, Claims, v_Claim>();
            }
            if (t == typeof(IRallatoClaimSubscriberInfo))
            {
                return LoadAll<T, ClaimSubscriberInfo, v_ClaimSubscriberInfo>();
            }
            if (t == typeof(IRallatoClaimProcedureInfo))
            {
                return LoadAll<T, ClaimProcedureInfo, v_ClaimProcedureInfo>();
            }
            if (t == typeof(IRallatoClaimOtherCoverageInfo))
            {
                return LoadAll<T, ClaimOtherCoverageInfo, v_ClaimOtherCoverageInfo>();
            }
            if (t == typeof(IRallatoClaimBillingRenderInfo))
            {
                return LoadAll<T, ClaimBillingRenderInfo, v_ClaimBillingRenderInfo>();
            }
            if (t == typeof(IRallatoBatchClaims))
            {
                return LoadAll<T, BatchClaims, v_BatchClaim>();
            }
            if (t == typeof(IRallatoPendingClaims))
            {
                // Pending claims, and the insurance carrier branch below, read DDP_ record types.
                return LoadAll<T, PendingClaims, DDP_PendingClaimsRec>();
            }
            if (t == typeof(IRallatoProcedureRec))
            {
                return LoadAll<T, ProcedureRec, v_ProcedureRec>();
            }
            if (t == typeof(IRallatoClaimInsCarrierInfo))
            {
                return LoadAll<T, ClaimInsCarrierInfo, DDP_ClaimInsCarrier>();
            }
            return new List<T>();
        }
        #endregion
        #region api methods


        public IRallatoDef_Specialty GetSpecialtyByID(int id)
        {

            try
            {
                // The GetEntity result is cast to v_DEF_Specialty before wrapping; a null result
                // reaches the DEF_Specialty constructor unchanged.
                return new DEF_Specialty((v_DEF_Specialty)_connection.GetEntity<v_DEF_Specialty>(id));
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    // Retries by calling itself. Unlike LoadAll there is no flag, so as long as
                    // each failure carries a recognised message, repair and recall repeat.
                    return GetSpecialtyByID(id);
                }
                throw ex;
            }
        }

        public IRallatoPatient GetPatientByID(int id)
        {
            try
            {
                // Builds the record from id through v_Patient's own constructor instead of
                // _connection.GetEntity, so the connection it reads through is chosen inside
                // v_Patient.
                return new Patient(new v_Patient(id));
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetPatientByID(id);
                }
                throw ex;
            }
        }
        public IRallatoPatient GetPatientByGuid(string guid)
        {
            try
            {
                // Same construction as GetPatientByID, but the record is keyed by a guid string.
                return new Patient(new v_Patient(guid));
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetPatientByGuid(guid);
                }
                throw ex;
            }
        }
        public IRallatoEmployer GetEmployerByID(int id)
        {
            try
            {
                // A null from GetEntity goes to Employer unchanged, unlike the eDex getters below,
                // which substitute a blank record.
                return new Employer((v_Employer)_connection.GetEntity<v_Employer>(id));
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetEmployerByID(id);
                }
                throw ex;
            }

        }
        public IRallatoInsurance GetInsuranceByID(int id)
        {
            try
            {
                return new InsuranceCarrier((v_InsurancePlan)_connection.GetEntity<v_InsurancePlan>(id));
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetInsuranceByID(id);
                }
                throw ex;
            }

        }
        public IRallatoLab GetLabByID(int id)
        {
            try
            {
                return new Lab((v_Lab)_connection.GetEntity<v_Lab>(id));
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetLabByID(id);
                }
                throw ex;
            }

        }
        public IRallatoStaff GetStaffByID(string id)
        {
            try
            {
                // Staff, like providers below, are keyed by a string id rather than an int.
                return new Staff((v_Staff)_connection.GetEntity<v_Staff>(id));
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetStaffByID(id);
                }
                throw ex;
            }
        }
        public IRallatoProvider GetProviderByID(string id)
        {
            try
            {
                return new Provider((v_Provider)_connection.GetEntity<v_Provider>(id));
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetProviderByID(id);
                }
                throw ex;
            }
        }
        public IRallatoContactCategory GetCategoryByID(int id)
        {
            try
            {
                var rec = (eDexCategoryRecord)_connection.GetEntity<eDexCategoryRecord>(id);

                // A missing category yields a wrapper around a blank eDexCategoryRecord, so this
                // never returns null and callers must tell absence from the wrapper's contents.
                if (rec == null)
                {
                    rec = new eDexCategoryRecord();
                }
                return new eDexCategory(rec);
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetCategoryByID(id);
                }
                throw ex;
            }

        }

        public IRallatoContact GetContactByID(int id)
        {
            try
            {
                var rec = (eDexContactRecord)_connection.GetEntity<eDexContactRecord>(id);

                // Same blank-record fallback as GetCategoryByID: a missing contact still returns a
                // non-null wrapper.
                if (rec == null)
                {
                    rec = new eDexContactRecord();
                }
                return new eDexContact(rec);


            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetContactByID(id);
                }
                throw ex;
            }
        }
        public IRallatoNoteTemplate GetNoteTemplateByID(int id)
        {
            try
            {
                var rec = (eDexNoteTemplateRecord)_connection.GetEntity<eDexNoteTemplateRecord>(id);

                // Same blank-record fallback: a missing template still returns a non-null
                // eDexNoteTemplate.
                if (rec == null)
                {
                    rec = new eDexNoteTemplateRecord();
                }
                return new eDexNoteTemplate(rec);
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetNoteTemplateByID(id);
                }
                throw ex;
            }
        }
        public IRallatoReferral GetReferralByID(int id)
        {
            try
            {
                return new Referral((v_Referral)_connection.GetEntity<v_Referral>(id));
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetReferralByID(id);
                }
                throw ex;
            }

        }
        public IRallatoAppointment GetAppointmentByID(int id)
        {
            try
            {
                return new Appointment((v_Appointment)_connection.GetEntity<v_Appointment>(id));
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetAppointmentByID(id);
                }
                throw ex;
            }

        }
        public IRallatoNote GetAppointmentNoteByID(int id)
        {
            try
            {
                // The appointment note wrapper is handed back under the general IRallatoNote
                // interface.
                return new Note_Appointment((vNoteRec_Appt)_connection.GetEntity<vNoteRec_Appt>(id));
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetAppointmentNoteByID(id);
                }
                throw ex;
            }
        }

        /// <summary>
        /// Get the extended note of a contact for a given category
        /// </summary>
        /// <param name="ContactID"></param>
        /// <param name="CategoryID"></param>
        /// <returns></returns>
        public IRallatoExtendedNote GetExtendedNote(int ContactID, int CategoryID)
        {
            try
            {
                // The record is built from the contact and category pair, not from a note id; what
                // an unmatched pair produces depends on eDexNoteRecord.
                return new eDexNote(new eDexNoteRecord(ContactID, CategoryID));
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetExtendedNote(ContactID, CategoryID);
                }
                throw ex;
            }
        }
        public IRallatoExtendedNote GetExtendedNoteByID(int id)
        {
            try
            {
                // No blank-record fallback here: whatever GetEntity returns, null included, goes
                // straight into eDexNote.
                var rec = (eDexNoteRecord)_connection.GetEntity<eDexNoteRecord>(id);

                return new eDexNote(rec);


            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetExtendedNoteByID(id);
                }
                throw ex;
            }
        }
        /// <summary>
        /// Return a procedure, not to be confused with a procedure code group
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public IRallatoProcedureRec GetProcedureByProcid(int id)
        {
            // No try/catch, so every error, including those RepairConnection would handle, reaches
            // the caller without a reconnect.
            return new ProcedureRec(new v_ProcedureRec(id));
        }
        /// <summary>
        /// Get a claim by its Pelnero ID
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public IRallatoClaims GetClaimByClaimID(int id)
        {
            // This id query gets no connection from this provider, while the guid query below is
            // given _connection. A null record becomes a null return instead of a wrapper.
            var rec = v_Claim.DDP_ClaimsByID(id);

            if (rec != null)
            {
                return new Claims(rec);
            }
            return null;
        }
        /// <summary>
        /// Get a claim by its guid
        /// </summary>
        /// <param name="guid"></param>
        /// <returns></returns>
        public IRallatoClaims GetClaimByGuid(string guid)
        {
            // Passes the shared connection, but like every claim getter here it has no catch, so
            // connection errors are not repaired.
            var rec = v_Claim.DDP_ClaimByGuid(guid, _connection);

            if (rec != null)
            {
                return new Claims(rec);
            }
            return null;

        }
        /// <summary>
        /// Get a pending claim 
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public IRallatoPendingClaims GetPendingClaimByID(int id)
        {
            // Null from the query means no pending claim; the method then returns null rather than
            // an empty wrapper.
            var rec = DDP_PendingClaimsRec.DDP_GetPendingClaimsRecByID(id);
            if (rec != null)
            {
                return new PendingClaims(rec);
            }
            return null;
        }
        /// <summary>
        /// Get a pending claim by its guid
        /// </summary>
        /// <param name="guid"></param>
        /// <returns></returns>
        public IRallatoPendingClaims GetPendingClaimByGuid(string guid)
        {
            // Guid lookups pass _connection to the static query; id lookups such as the one above
            // do not.
            var rec = DDP_PendingClaimsRec.DDP_GetPendingClaimRecByGuid(guid, _connection);

            if (rec != null)
            {
                return new PendingClaims(rec);
            }
            return null;
        }
        /// <summary>
        /// Get a claim subscriber record by its Pelnero ID
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public IRallatoClaimSubscriberInfo GetClaimSubscriberInfoByID(int id)
        {
            // The id goes to a query named for claim ids; one record or null comes back, and null
            // is returned as is.
            var rec = v_ClaimSubscriberInfo.DDP_GetClaimSubscriberInfoByClaimID(id);

            if (rec != null)
            {
                return new ClaimSubscriberInfo(rec);
            }
            return null;
        }
        /// <summary>
        /// Get a claim subscriber record by its guid
        /// </summary>
        /// <param name="guid"></param>
        /// <returns></returns>
        public IRallatoClaimSubscriberInfo GetClaimSubscriberInfoByGuid(string guid)
        {
            var rec = v_ClaimSubscriberInfo.DDP_GetClaimSubscriberInfoByGuid(guid, _connection);

            if (rec != null)
            {
                return new ClaimSubscriberInfo(rec);
            }
            return null;
        }
        /// <summary>
        /// Get a claim procedure record by its Pelnero ID
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public List<IRallatoClaimProcedureInfo> GetClaimProcedureInfoByID(int id)
        {
            // Returns a list even when no rows match, in which case it is empty. The query's
            // result is enumerated without a null check.
            var procInfoList = new List<IRallatoClaimProcedureInfo>();

            var procInfoRecs = v_ClaimProcedureInfo.DDP_GetClaimProcedureInfoByClaimID(id, _connection);

            foreach (var procInfo in procInfoRecs)
            {
                procInfoList.Add(new ClaimProcedureInfo(procInfo));
            }

            return procInfoList;
        }
        /// <summary>
        /// Get a claim procedure record by its guid
        /// </summary>
        /// <param name="guid"></param>
        /// <returns></returns>
        public List<IRallatoClaimProcedureInfo> GetClaimProcedureInfoByGuid(string guid)
        {
            var procInfoList = new List<IRallatoClaimProcedureInfo>();

            // Same wrapping as the id variant, but the query is given the shared connection.
            var procInfoRecs = v_ClaimProcedureInfo.DDP_GetClaimProcedureInfoByGuid(guid, _connection);

            foreach (var procInfo in procInfoRecs)
            {
                procInfoList.Add(new ClaimProcedureInfo(procInfo));
            }

            return procInfoList;

        }
        /// <summary>
        /// Get a claim other coverage record by its Pelnero ID
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public IRallatoClaimOtherCoverageInfo GetClaimOtherCoverageInfoByID(int id)
        {
            // One record or null; null is passed through to the caller.
            var rec = v_ClaimOtherCoverageInfo.DDP_GetClaimOtherCoverageInfoByID(id);

            if (rec != null)
            {
                return new ClaimOtherCoverageInfo(rec);
            }
            return null;

        }
        /// <summary>
        /// Get a claim other coverage record by its guid
        /// </summary>
        /// <param name="guid"></param>
        /// <returns></returns>
        public IRallatoClaimOtherCoverageInfo GetClaimOtherCoverageInfoByGuid(string guid)
        {
            // Guid variant of the lookup above, run on the shared connection.
            var rec = v_ClaimOtherCoverageInfo.DDP_GetClaimOtherCoverageInfoByGuid(guid, _connection);

            if (rec != null)
            {
                return new ClaimOtherCoverageInfo(rec);
            }
            return null;
        }
        /// <summary>
        /// Get a Claim Billing and Render Prov Info Record
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public IRallatoClaimBillingRenderInfo GetClaimBillingRenderInfoByID(int id)
        {
            // Null from the query becomes a null return rather than a wrapper.
            var rec = v_ClaimBillingRenderInfo.DDP_GetClaimBillingRenderInfoByID(id);

            if (rec != null)
            {
                return new ClaimBillingRenderInfo(rec);
            }
            return null;
        }
        /// <summary>
        /// Get a Claim Billing and Render Prov Info Record
        /// </summary>
        /// <param name="guid"></param>
        /// <returns></returns>
        public IRallatoClaimBillingRenderInfo GetClaimBillingRenderInfoByGuid(string guid)
        {
            // Guid variant, run on _connection; null passes through as null.
            var rec = v_ClaimBillingRenderInfo.DDP_GetClaimBillingRenderInfoByGuid(guid, _connection);

            if (rec != null)
            {
                return new ClaimBillingRenderInfo(rec);
            }
            return null;
        }

        /// <summary>
        /// Get a batch claim by its Pelnero ID
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public IRallatoBatchClaims GetBatchClaimByClaimID(int id)
        {
            // Batch claims follow the claim pattern: id lookup without a connection argument, null
            // passed through.
            var rec = v_BatchClaim.DDP_GetBatchClaimsByID(id);

            if (rec != null)
            {
                return new BatchClaims(rec);
            }
            return null;
        }
        /// <summary>
        /// Get a batch claim by its guid
        /// </summary>
        /// <param name="guid"></param>
        /// <returns></returns>
        public IRallatoBatchClaims GetBatchClaimByClaimGuid(string guid)
        {
            // Guid lookup on the shared connection; a missing batch claim returns null.
            var rec = v_BatchClaim.DDP_GetBatchClaimsByGuid(guid, _connection);

            if (rec != null)
            {
                return new BatchClaims(rec);
            }
            return null;

        }

        public IRallatoClaimInsCarrierInfo GetClaimInsCarrierByClaimID(int id)
        {
            // Only an id lookup exists for carrier info in this provider; there is no guid
            // variant, and null passes through.
            var rec = DDP_ClaimInsCarrier.DDP_GetClaimInsCarrierByID(id);

            if (rec != null)
            {
                return new ClaimInsCarrierInfo(rec);
            }
            return null;
        }
        public List<IRallatoPatient> GetAllPatientsByStatus(int StatusID)
        {
            try
            {
                // StatusID is narrowed to byte before the enum cast. In an unchecked context 300
                // becomes 44 (300 − 256), so values outside 0 to 255 wrap around instead of
                // failing.
                var ec = v_Patient.GetPatListByStatus((Rallato.Common.Patient.EPatientStatus)((byte)StatusID), _connection);
                var result = new List<IRallatoPatient>();
                foreach (var item in ec)
                {
                    result.Add(new Patient(item));
                }
                return result;
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetAllPatientsByStatus(StatusID);
                }
                throw ex;
            }
        }
        public List<IRallatoPatient> GetAllPatientsByProvider(string ProvID)
        {
            try
            {
                // The provider id is a string, matching GetProviderByID.
                var ec = v_Patient.GetPatListByProvider(ProvID, _connection);
                var result = new List<IRallatoPatient>();
                foreach (var item in ec)
                {
                    result.Add(new Patient(item));
                }
                return result;
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetAllPatientsByProvider(ProvID);
                }
                throw ex;
            }
        }

        public List<IRallatoPatient> GetAllPatientsByReferredByID(int ReferralID)
        {
            try
            {
                // Selects patients by the referral source id; GetAllPatientsByReferredToID below
                // uses the referral target instead.
                var ec = v_Patient.GetPatListByReferredByID(ReferralID, _connection);
                var result = new List<IRallatoPatient>();
                foreach (var item in ec)
                {
                    result.Add(new Patient(item));
                }
                return result;
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetAllPatientsByReferredByID(ReferralID);
                }
                throw ex;
            }
        }
        public List<IRallatoPatient> GetAllPatientsByReferredToID(int ReferralID)
        {
            try
            {
                // Same wrapping as the referred-by query, with the referral id matched as the
                // referral target.
                var ec = v_Patient.GetPatListByReferredToID(ReferralID, _connection);
                var result = new List<IRallatoPatient>();
                foreach (var item in ec)
                {
                    result.Add(new Patient(item));
                }
                return result;
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetAllPatientsByReferredToID(ReferralID);
                }
                throw ex;
            }
        }
        public List<IRallatoPatient> GetAllPatientsByEmployer(int EmployerID)
        {
            try
            {
                // Each row from the employer query is wrapped as a Patient in the order returned.
                var ec = v_Patient.GetPatListByEmployer(EmployerID, _connection);
                var result = new List<IRallatoPatient>();
                foreach (var item in ec)
                {
                    result.Add(new Patient(item));
                }
                return result;
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetAllPatientsByEmployer(EmployerID);
                }
                throw ex;
            }
        }
        /// <summary>
        /// Get a list of patients who have a given insurance id.
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public List<IRallatoPatient> GetAllPatientsByInsuranceID(int id)
        {
            try
            {
                var recs = v_Patient.GetPatListByInsuranceID(id, _connection);


                var result = new List<IRallatoPatient>();
                // Only this patient query is checked for null: a null result returns an empty list
                // instead of failing in the loop.
                if (recs == null) { return result; }
                foreach (var item in recs)
                {
                    result.Add(new Patient(item));
                }
                return result;
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetAllPatientsByInsuranceID(id);
                }
                throw ex;
            }
        }
        public List<IRallatoPatient> GetPatientListByGaurID(int id, int excludeid)
        {
            try
            {
                // excludeid is handed to the query along with the guarantor id, so the query can
                // leave one patient out of the result.
                var ec = v_Patient.GetPatListByGuarID(id, excludeid, _connection);
                var result = new List<IRallatoPatient>();
                foreach (var item in ec)
                {
                    result.Add(new Patient(item));
                }
                return result;
            }
            catch (Exception exe)
            {
                if (RepairConnection(exe))
                {
                    return GetPatientListByGaurID(id, excludeid);
                }
                throw exe;

            }
        }
        /// <summary>
        /// Get a list of contacts by Lab or Productivity Contact Category
        /// </summary>
        /// <param name="id"></param>
        /// <returns></returns>
        public List<IRallatoContact> GetAllContactsByCategoryID(int id)
        {
            try
            {
                // Rows come from a static query on eDexContactRecord using the shared connection;
                // each is wrapped as an eDexContact.
                var ec = eDexContactRecord.GetContactsByCategoryID(id, _connection);
                var result = new List<IRallatoContact>();
                foreach (var item in ec)
                {
                    result.Add(new eDexContact(item));
                }
                return result;
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetAllContactsByCategoryID(id);
                }
                throw ex;
            }
        }

        public List<IRallatoInsurance> GetEmployerLinkedInsurancePlans(int id)
        {
            try
            {
                // Plans linked to the employer id are read on the shared connection and wrapped as
                // InsuranceCarrier, the same wrapper used for v_InsurancePlan elsewhere.
                var ec = v_InsurancePlan.GetEmployerLinkedInsurancePlans(id, _connection);
                var result = new List<IRallatoInsurance>();
                foreach (var item in ec)
                {
                    result.Add(new InsuranceCarrier(item));
                }
                return result;
            }
            catch (Exception ex)
            {
                if (RepairConnection(ex))
                {
                    return GetEmployerLinkedInsurancePlans(id);
                }
                throw ex;
            }
        }
        public List<IRallatoAppointment> GetAppointmentsEditedSince(DateTime time)
        {
            var appts = new List<IRallatoAppointment>();

            // No catch here, so connection errors are not repaired. The loop declares
            // v_Appointment, so each element is cast as it is enumerated.
            var list = v_Appointment.LoadAppointmentsModifiedSince(time, _connection);

            foreach (v_Appointment ap in list)
            {
                appts.Add(new Appointment(ap));
            }
            return appts;
        }
        #endregion
        #region api methods that modify data

        // INTERNAL USE ONLY
        /// <summary>
        /// This is called by the main thread in Pelnero to create a new patient for a ChartMe app.  Do not call
        /// this generically unless you explictily know what it does
        /// </summary>
        /// <param name="fname">First name</param>
        /// <param name="lname">Last name</param>
        /// <param name="provid">PID of the patients primary</param>
        /// <param name="linktoid">Can be the GUID for the patient to link or a PATID for a newly generated patients record</param>
        /// <returns></returns>
        public IRallatoPatient CreatePatient(string fname, string lname, string provid, int linktoid)
        {
            // Patient is constructed with a null record only to reach CreateNewPatient, whose
            // result is returned as is; no connection is passed from this provider.
            return new Patient(null).CreateNewPatient(fname, lname, provid, linktoid);
        }

        /// <summary>
        /// This is called by the main thread in Pelnero to create a new patient for a ChartMe app.  Do not call
        /// this generically unless you explictily know what it does.  Since this method is used from the main thread,
        /// it is safe to write directly to PORep.
        /// </summary>
        /// <param name="apptid">APPTID of the appointment record we are using to generate a new patient</param>
        /// <param name="linktoid">Can be the GUID for the patient to link or 0 for a blank, newly generated patients record</param>
        /// <returns></returns>
        public IRallatoPatient CreatePatientFromAppt(int apptid, int linktoid)
        {
            // Same pattern as CreatePatient: a Patient with a null record calls
            // CreateNewPatientFromAppt, which builds the patient from the appointment id.
            return new Patient(null).CreateNewPatientFromAppt(apptid, linktoid);
        }


        #endregion


    }
}
