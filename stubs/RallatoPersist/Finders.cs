// Stand-in for the host program's record classes: the constructors that load a record and the static finders
// (Rallato.PORep.ViewBasedClasses, Rallato.PORep.eDex), each a select over the admin tables.
using System;
using System.Collections.Generic;
using Rallato.Common.Appointment;
using Rallato.Common.Patient;
using Rallato.Persist;
using Rallato.Persist.Core;

namespace Rallato.PORep.ViewBasedClasses
{
    public partial class v_Patient
    {
        public v_Patient() { }
        public v_Patient(int id) { Load("Patient_id = ?", id); }
        public v_Patient(string guid) { Load("Patient_guid = ?", guid); }
        public static EntityCollection<v_Patient> GetPatListByStatus(EPatientStatus status, Connection c) { return Find<v_Patient>(c, "Status = ?", status); }
        public static EntityCollection<v_Patient> GetPatListByProvider(string provId, Connection c) { return Find<v_Patient>(c, "Pri_provider_id = ?", provId); }
        public static EntityCollection<v_Patient> GetPatListByReferredByID(int refId, Connection c) { return Referred(refId, 0, c); }
        public static EntityCollection<v_Patient> GetPatListByReferredToID(int refId, Connection c) { return Referred(refId, 1, c); }
        static EntityCollection<v_Patient> Referred(int refId, int to, Connection c)
        {
            return Find<v_Patient>(c, "Patient_id in (select Patient_id from admin.PatReferral where Ref_id = ? and Referred_to = ?)", refId, to);
        }
        public static EntityCollection<v_Patient> GetPatListByEmployer(int empId, Connection c) { return Find<v_Patient>(c, "Employer_id = ?", empId); }
        public static EntityCollection<v_Patient> GetPatListByInsuranceID(int insId, Connection c)
        {
            return Find<v_Patient>(c, "exists (select 1 from admin.v_InsuredRec i where i.Ins_plan_id = ? and i.Insured_id in " +
                "(Primdentalinsuredid, Secdentalinsuredid, Primmedicalinsuredid, Secmedicalinsuredid))", insId);
        }
        public static EntityCollection<v_Patient> GetPatListByGuarID(int guarId, int excludeId, Connection c) { return Find<v_Patient>(c, "Guar_id = ? and Patient_id <> ?", guarId, excludeId); }
    }

    public partial class v_Appointment
    {
        public List<ApptFollowupReason> FollowupList = new List<ApptFollowupReason>();
        public List<ApptProcedureInfo> Procedures = new List<ApptProcedureInfo>();
        public NewPatientInfo NewPatientInfo;
        public v_Appointment() { }
        public v_Appointment(int id) { Load("Appointment_id = ?", id); }

        /// <summary>Writes the appointment (a new one when its id is 0) and, when given, its note.</summary>
        public bool Save(string note, Connection c)
        {
            var now = DateTime.Now;
            Modified_time_stamp = now.AddTicks(-(now.Ticks % TimeSpan.TicksPerSecond));
            bool ok = Appointment_id == 0 ? Save(c) : Update(c);
            if (ok && note != null)
            {
                var n = new vNoteRec_Appt { Appointment_id = Appointment_id, Notetext = note, Lastmodified = Modified_time_stamp };
                ok = One<vNoteRec_Appt>(c, "Appointment_id = ?", Appointment_id) != null ? n.Update(c) : n.Save(c);
            }
            return ok;
        }
        public static EntityCollection<v_Appointment> LoadAppointmentsModifiedSince(DateTime since, Connection c) { return Find<v_Appointment>(c, "Modified_time_stamp >= ?", since); }
    }

    public partial class vNoteRec_Appt
    {
        public vNoteRec_Appt() { }
        public vNoteRec_Appt(int apptId) { Load("Appointment_id = ?", apptId); }
    }

    public partial class v_ProcedureRec
    {
        public v_ProcedureRec() { }
        public v_ProcedureRec(int id) { Load("Procid = ?", id); }
    }

    public partial class v_InsurancePlan
    {
        List<v_CoverageTableRec> _coverage;
        public List<v_CoverageTableRec> CoverageTableData
        {
            get { return _coverage ?? (_coverage = Find<v_CoverageTableRec>(null, "Ins_id = ?", Ins_id)); }
            set { _coverage = value; }
        }
        public static EntityCollection<v_InsurancePlan> GetEmployerLinkedInsurancePlans(int empId, Connection c) { return Find<v_InsurancePlan>(c, "Employer_id = ?", empId); }
    }

    public partial class v_Claim
    {
        public static v_Claim DDP_ClaimsByID(int id) { return One<v_Claim>(null, "Claim_claimid = ?", id); }
        public static v_Claim DDP_ClaimByGuid(string guid, Connection c) { return One<v_Claim>(c, "Claim_guid = ?", guid); }
    }
    public partial class DDP_PendingClaimsRec
    {
        public static DDP_PendingClaimsRec DDP_GetPendingClaimsRecByID(int id) { return One<DDP_PendingClaimsRec>(null, "Claim_id = ?", id); }
        public static DDP_PendingClaimsRec DDP_GetPendingClaimRecByGuid(string guid, Connection c) { return One<DDP_PendingClaimsRec>(c, "Claim_guid = ?", guid); }
    }
    public partial class v_ClaimSubscriberInfo
    {
        public static v_ClaimSubscriberInfo DDP_GetClaimSubscriberInfoByClaimID(int id) { return One<v_ClaimSubscriberInfo>(null, "Claim_id = ?", id); }
        public static v_ClaimSubscriberInfo DDP_GetClaimSubscriberInfoByGuid(string guid, Connection c) { return One<v_ClaimSubscriberInfo>(c, "Claim_guid = ?", guid); }
    }
    public partial class v_ClaimProcedureInfo
    {
        public static EntityCollection<v_ClaimProcedureInfo> DDP_GetClaimProcedureInfoByClaimID(int id, Connection c) { return Find<v_ClaimProcedureInfo>(c, "Claim_id = ?", id); }
        public static EntityCollection<v_ClaimProcedureInfo> DDP_GetClaimProcedureInfoByGuid(string guid, Connection c) { return Find<v_ClaimProcedureInfo>(c, "Claim_guid = ?", guid); }
    }
    public partial class v_ClaimOtherCoverageInfo
    {
        public static v_ClaimOtherCoverageInfo DDP_GetClaimOtherCoverageInfoByID(int id) { return One<v_ClaimOtherCoverageInfo>(null, "Claim_id = ?", id); }
        public static v_ClaimOtherCoverageInfo DDP_GetClaimOtherCoverageInfoByGuid(string guid, Connection c) { return One<v_ClaimOtherCoverageInfo>(c, "Claim_guid = ?", guid); }
    }
    public partial class v_ClaimBillingRenderInfo
    {
        public static v_ClaimBillingRenderInfo DDP_GetClaimBillingRenderInfoByID(int id) { return One<v_ClaimBillingRenderInfo>(null, "Claim_id = ?", id); }
        public static v_ClaimBillingRenderInfo DDP_GetClaimBillingRenderInfoByGuid(string guid, Connection c) { return One<v_ClaimBillingRenderInfo>(c, "Claim_guid = ?", guid); }
    }
    public partial class v_BatchClaim
    {
        public static v_BatchClaim DDP_GetBatchClaimsByID(int id) { return One<v_BatchClaim>(null, "Claim_claimid = ?", id); }
        public static v_BatchClaim DDP_GetBatchClaimsByGuid(string guid, Connection c) { return One<v_BatchClaim>(c, "Claim_guid = ?", guid); }
    }
    public partial class DDP_ClaimInsCarrier
    {
        public static DDP_ClaimInsCarrier DDP_GetClaimInsCarrierByID(int id) { return One<DDP_ClaimInsCarrier>(null, "Claim_claimid = ?", id); }
    }
}

namespace Rallato.PORep.eDex
{
    public partial class eDexNoteRecord
    {
        public eDexNoteRecord() { }
        /// <summary>The extended note attached to a contact within a category.</summary>
        public eDexNoteRecord(int contactId, int categoryId) { Load("Attachedtoid = ? and Attachtotype = ?", contactId, categoryId); }
    }
    public partial class eDexContactRecord
    {
        public static EntityCollection<eDexContactRecord> GetContactsByCategoryID(int categoryId, Connection c) { return Find<eDexContactRecord>(c, "Contactcategoryid = ?", categoryId); }
    }
}
