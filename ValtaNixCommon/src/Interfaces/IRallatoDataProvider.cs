/*
 * Lookup surface that plugins call for core data. It offers explicit connection calls, raw
 * commands, generic bulk loading, and typed getters that return the read-only interfaces in this
 * namespace by int id, string id or guid. A claim can be fetched whole through GetClaimByClaimID,
 * or in parts through the subscriber, procedure, other-coverage, billing/render and carrier
 * getters.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

namespace ValtaNix.Common.Interfaces
{
    /// <summary>
    /// Allows third-party plugins to request data about patients from the core program.  
    /// Somewhat analogous to a DataAccess layer.
    /// 
    /// Required to close the database connection.
    /// </summary>
    public interface IRallatoDataProvider
    {
        void OpenConnection();

        void CloseConnection();

        /// <summary>
        /// CreateCommand returns the System.Data IDbCommand interface, which extends IDisposable,
        /// so callers can dispose the command after use.
        /// </summary>
        IDbCommand CreateCommand();

        /// <summary>
        /// LoadAll&lt;T&gt; has no constraint on T, so the type argument alone selects what is
        /// loaded.
        /// </summary>
        List<T> LoadAll<T>();

        /// <summary>
        /// Most lookups come in pairs, one keyed by int id and one by string guid, for example
        /// GetPatientByID and GetPatientByGuid. Staff and provider ids are strings.
        /// </summary>
        IRallatoPatient GetPatientByID(int id);

        IRallatoPatient GetPatientByGuid(string guid);

        IRallatoEmployer GetEmployerByID(int id);

        IRallatoInsurance GetInsuranceByID(int id);

        IRallatoLab GetLabByID(int id);

        IRallatoStaff GetStaffByID(string id);

        IRallatoProvider GetProviderByID(string id);

        IRallatoContactCategory GetCategoryByID(int id);

        IRallatoContact GetContactByID(int id);

        /// <summary>
        /// GetExtendedNote takes a contact id and a category id, while GetExtendedNoteByID takes
        /// the note's own id.
        /// </summary>
        IRallatoNoteTemplate GetNoteTemplateByID(int id);

        IRallatoExtendedNote GetExtendedNote(int ContactID, int CategoryID);

        IRallatoExtendedNote GetExtendedNoteByID(int id);

        IRallatoReferral GetReferralByID(int id);

        IRallatoAppointment GetAppointmentByID(int id);

        IRallatoNote GetAppointmentNoteByID(int id);

        IRallatoClaims GetClaimByClaimID(int id);

        IRallatoClaims GetClaimByGuid(string guid);

        IRallatoPendingClaims GetPendingClaimByID(int id);

        IRallatoPendingClaims GetPendingClaimByGuid(string guid);

        IRallatoClaimSubscriberInfo GetClaimSubscriberInfoByID(int id);

        IRallatoClaimSubscriberInfo GetClaimSubscriberInfoByGuid(string guid);

        /// <summary>
        /// Procedure info comes back as a List, since one claim can carry several procedure lines.
        /// </summary>
        List<IRallatoClaimProcedureInfo> GetClaimProcedureInfoByID(int id);

        List<IRallatoClaimProcedureInfo> GetClaimProcedureInfoByGuid(string guid);

        IRallatoClaimOtherCoverageInfo GetClaimOtherCoverageInfoByID(int id);

        IRallatoClaimOtherCoverageInfo GetClaimOtherCoverageInfoByGuid(string guid);

        IRallatoClaimBillingRenderInfo GetClaimBillingRenderInfoByID(int id);

        IRallatoClaimBillingRenderInfo GetClaimBillingRenderInfoByGuid(string guid);

        IRallatoBatchClaims GetBatchClaimByClaimID(int id);

        IRallatoBatchClaims GetBatchClaimByClaimGuid(string guid);

        IRallatoProcedureRec GetProcedureByProcid(int id);

        /// <summary>
        /// The carrier lookup exists only in a claim-id form; there is no guid form.
        /// </summary>
        IRallatoClaimInsCarrierInfo GetClaimInsCarrierByClaimID(int id);

        /// <summary>
        /// The GetAll getters each filter by a single key and return a List.
        /// </summary>
        List<IRallatoPatient> GetAllPatientsByStatus(int StatusID);

        List<IRallatoPatient> GetAllPatientsByProvider(string ProvID);

        List<IRallatoPatient> GetAllPatientsByReferredByID(int ReferralID);

        List<IRallatoPatient> GetAllPatientsByReferredToID(int ReferralID);

        List<IRallatoPatient> GetAllPatientsByEmployer(int EmployerID);

        List<IRallatoPatient> GetAllPatientsByInsuranceID(int ID);

        List<IRallatoContact> GetAllContactsByCategoryID(int id);

        /// <summary>
        /// GetPatientListByGaurID takes a second id, excludeid, which the other list getters do not
        /// have.
        /// </summary>
        List<IRallatoPatient> GetPatientListByGaurID(int id, int excludeid);

        List<IRallatoInsurance> GetEmployerLinkedInsurancePlans(int id);

        /// <summary>
        /// GetAppointmentsEditedSince filters by a DateTime cutoff rather than by an id.
        /// </summary>
        List<IRallatoAppointment> GetAppointmentsEditedSince(DateTime time);
    }
}
