// ValtaNixCommon: each job through DataManager.Create as a plug-in calls it, over the seeded host database
// (stubs/RallatoPersist/db, loaded by .ci/services).
using System;
using System.Collections.Generic;
using System.Linq;
using Rallato.Common.Appointment;
using Rallato.Common.Misc;
using ValtaNix.Common;
using ValtaNix.Common.Exceptions;
using ValtaNix.Common.Interfaces;
using Xunit;

/// <summary>
/// Each test runs against the seeded host database through the same data-provider interface a
/// plug-in uses, so results depend on the seeded rows and on writes made by earlier tests.
/// </summary>
public class ValtaNixCommonTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new instance for each test, so every test gets its own provider, opened in
    /// the constructor and closed in Dispose.
    /// </summary>
    readonly IRallatoDataProvider dp = DataManager.Create("rallato", "rallato");

    public ValtaNixCommonTests() { dp.OpenConnection(); }
    public void Dispose() { dp.CloseConnection(); }

    /// <summary>
    /// Binds each argument as a positional parameter in order, matching the ? markers in the SQL,
    /// and returns the first column of the first row. The tests also use it for inserts and deletes
    /// and ignore the result.
    /// </summary>
    object Scalar(string sql, params object[] args)
    {
        var cmd = dp.CreateCommand();
        cmd.CommandText = sql;
        foreach (var a in args) { var p = cmd.CreateParameter(); p.Value = a; cmd.Parameters.Add(p); }
        return cmd.ExecuteScalar();
    }

    [Fact]
    public void ConnectionRunsRawSqlAndRefusesABadLogin()
    {
        Assert.Equal("6f1c2a8e-5b7d-4e0a-9c3f-1d2e3f4a5b6c", Scalar("Select OptionValue from admin.Options where optionkey = 'DatabaseGUID'"));
        // The wrong password does not fail inside Create. It fails only when OpenConnection is
        // called.
        Assert.ThrowsAny<Exception>(() => DataManager.Create("rallato", "wrong").OpenConnection());
        // A third argument that the host did not produce makes Create return null instead of
        // throwing.
        Assert.Null(DataManager.Create("rallato", "rallato", "not a string the host encrypted"));
    }

    [Fact]
    public void LoadAllMapsEveryEntityKind()
    {
        var kinds = new[] { typeof(IRallatoPatient), typeof(IRallatoEmployer), typeof(IRallatoInsurance), typeof(IRallatoProvider), typeof(IRallatoStaff),
            typeof(IRallatoReferral), typeof(IRallatoLab), typeof(IRallatoContactCategory), typeof(IRallatoContact), typeof(IRallatoExtendedNote),
            typeof(IRallatoNoteTemplate), typeof(IRallatoAppointment), typeof(IRallatoDef_ApptStatus), typeof(IRallatoDef_Specialty), typeof(IRallatoClaims),
            typeof(IRallatoClaimSubscriberInfo), typeof(IRallatoClaimProcedureInfo), typeof(IRallatoClaimOtherCoverageInfo),
            typeof(IRallatoClaimBillingRenderInfo), typeof(IRallatoBatchClaims), typeof(IRallatoPendingClaims), typeof(IRallatoProcedureRec),
            typeof(IRallatoClaimInsCarrierInfo) };
        foreach (var k in kinds)
        {
            // LoadAll is generic and the kinds are only known at run time, so the method is closed
            // over each kind by reflection. Each kind must return at least one row, and that row
            // must implement the interface.
            var list = (System.Collections.IList)typeof(IRallatoDataProvider).GetMethod("LoadAll").MakeGenericMethod(k).Invoke(dp, null);
            Assert.True(list.Count > 0, k.Name);
            Assert.IsAssignableFrom(k, list[0]);
        }
        // The last name, a comma and the first name, followed by the middle initial because it is
        // not null.
        Assert.Contains(dp.LoadAll<IRallatoPatient>(), p => p.FormatName_LFM == "Smith, John A");
        Assert.Empty(dp.LoadAll<IRallatoAddress>());
    }

    [Fact]
    public void SingleRecordLookups()
    {
        Assert.Equal("John", dp.GetPatientByID(1).FirstName);
        Assert.Equal(2, dp.GetPatientByGuid("PAT-0002").PatID);
        Assert.Equal("Doe", dp.GetProviderByID("DENTIST").LastName);
        Assert.Equal("Lund", dp.GetStaffByID("FRONT1").LastName);
        Assert.Equal("Acme Tooling", dp.GetEmployerByID(1).Name);
        Assert.Equal("Bright Crowns Lab", dp.GetLabByID(1).Name);
        var referral = dp.GetReferralByID(1);
        Assert.Equal("Orthodontics", referral.SpecialtyText);
        Assert.Equal(Rallato.Common.Referral.EReferralType.Contact, referral.ReferralType);
        Assert.Equal("Bring old x-rays", dp.GetAppointmentNoteByID(1).NoteText);
        Assert.Equal(950m, dp.GetProcedureByProcid(1)._amt);
    }

    [Fact]
    public void PatientListsByCriterion()
    {
        // Sorting the IDs makes the array comparisons independent of the order the queries return
        // rows in.
        Func<List<IRallatoPatient>, int[]> ids = l => l.Select(p => p.PatID).OrderBy(i => i).ToArray();
        Assert.Equal(new[] { 3 }, ids(dp.GetAllPatientsByStatus(1)));
        Assert.Contains(2, ids(dp.GetAllPatientsByProvider("ORTHO1")));
        Assert.DoesNotContain(1, ids(dp.GetAllPatientsByProvider("ORTHO1")));
        Assert.Equal(new[] { 1, 2 }, ids(dp.GetAllPatientsByReferredByID(1)));
        Assert.Equal(new[] { 3 }, ids(dp.GetAllPatientsByReferredToID(1)));
        Assert.Equal(new[] { 1 }, ids(dp.GetAllPatientsByEmployer(1)));
        Assert.Equal(new[] { 1 }, ids(dp.GetAllPatientsByInsuranceID(2)));
        Assert.Contains(2, ids(dp.GetPatientListByGaurID(1, 1)));
        Assert.DoesNotContain(1, ids(dp.GetPatientListByGaurID(1, 1)));
    }

    [Fact]
    public void ClaimDataLoadsLazilyByIdAndGuid()
    {
        var claim = dp.GetClaimByClaimID(10);
        Assert.Equal("Smith", claim._subscriber_lastname);
        Assert.Equal("1234567893", claim._billing_provider_npi);
        Assert.Equal("M-7", claim._other_ins_groupnum);
        Assert.Equal("Delta Shield", claim._inscarrier_insconame);
        Assert.Equal(1, claim._claim_insid);
        Assert.Equal(new[] { "D0220", "D2750" }, claim._claim_procedures.Select(p => p._proccode_adacode).OrderBy(s => s));
        Assert.Equal(10, dp.GetClaimByGuid("CLM-0010")._claim_claimid);
        Assert.Equal(950m, dp.GetPendingClaimByGuid("CLM-0010").claim_total_billed);
        Assert.Equal(2, dp.GetClaimProcedureInfoByGuid("CLM-0010").Count);
        Assert.Equal("G-100", dp.GetClaimSubscriberInfoByID(10)._subscriber_ins_groupnum);
        Assert.Equal("DENTIST", dp.GetClaimBillingRenderInfoByGuid("CLM-0010")._rendering_provider_id);
        Assert.Equal("SUB-555", dp.GetBatchClaimByClaimID(10)._claim_idnum);
        Assert.Equal("DS001", dp.GetClaimInsCarrierByClaimID(10)._inscarrier_payerid);
        // An unknown claim ID gives null, not an empty claim.
        Assert.Null(dp.GetClaimByClaimID(999));
        Assert.Null(dp.GetPendingClaimByID(999));
    }

    [Fact]
    public void InsurancePlansAndCoverageTables()
    {
        // Ordering by TableId fixes which table is compared first. The second table has 50 percent
        // coverage, requires pre-authorisation and has a 25 copayment.
        var cov = dp.GetInsuranceByID(1).CoverageData.OrderBy(c => c.TableId).ToList();
        Assert.Equal(new[] { 100, 50 }, cov.Select(c => c.PercentCov));
        Assert.True(cov[1].RequiresPreAuth);
        Assert.Equal(25m, cov[1].CoPayment);
        Assert.Equal(new[] { "Delta Shield" }, dp.GetEmployerLinkedInsurancePlans(1).Select(i => i.Name));
    }

    [Fact]
    public void AddressBookCreateUpdateDelete()
    {
        Assert.Equal("Labs", dp.GetCategoryByID(1).Description);
        Assert.Equal("Pickup Tuesdays and Fridays", dp.GetExtendedNote(1, 1).NoteText);
        Assert.Equal("Lab pickup", dp.GetNoteTemplateByID(1).TemplateName);

        // ID 0 gives a blank contact, and the first Update inserts it and assigns a nonzero
        // ContactID.
        var c = dp.GetContactByID(0);
        c.ContactName = "Ned Park"; c.ContactCategoryID = 2; c.Email = "ned@example.com";
        Assert.True(c.Update());
        Assert.NotEqual(0, c.ContactID);
        Assert.Contains(dp.GetAllContactsByCategoryID(2), x => x.ContactName == "Ned Park");
        Assert.False(c.IsStale);

        var other = dp.GetContactByID(c.ContactID);
        other.Phones = "217-555-0199";
        // The pause of just over a second separates the two saves in time before c is expected to
        // report stale.
        System.Threading.Thread.Sleep(1100);
        Assert.True(other.Update());
        Assert.True(c.IsStale);

        Assert.True(other.Delete());
        // After the delete, a lookup by the old ID returns a blank contact with ID 0 rather than
        // null.
        Assert.Equal(0, dp.GetContactByID(c.ContactID).ContactID);
    }

    [Fact]
    public void PatientNavigationFollowsLinks()
    {
        var john = dp.GetPatientByID(1);
        // The preferred name is added in parentheses after the last-first-middle form.
        Assert.Equal("Smith, John A (Jack)", john.FormatName_LFMP);
        Assert.Equal("Jane", john.PrimaryProvider.FirstName);
        Assert.Equal("Reyes", john.SecondaryProvider.LastName);
        Assert.Equal("Acme Tooling", john.EmployedBy.Name);
        Assert.Equal("Delta Shield", john.PrimaryDentalInsurance.Name);
        Assert.Equal("MedCare", john.PrimaryMedicalInsurance.Name);
        Assert.Null(john.SecondaryDentalInsurance);
        Assert.Equal(1, john.NextApptID);
        // The stored procedure returns the date at midnight, and the patient adds hour 14 and
        // minute 30 to it.
        Assert.Equal(new DateTime(2099, 1, 5, 14, 30, 0), john.NextApptDate);
        Assert.Equal("Crown prep", john.NextAppt.Reason);
        Assert.Equal(new[] { 1 }, john.FutureAppointments.Select(a => a.Appointment_id));
        Assert.Equal(1, dp.GetPatientByID(2).Guarantor.PatID);
        // John is his own guarantor, so Guarantor returns the same instance, not a newly loaded
        // copy.
        Assert.Same(john, john.Guarantor);

        // Reloading clears the cached providers, employer and next appointment, so the asserts
        // that follow reflect patient 3.
        john.LoadByID(3);
        // The trailing space comes from a middle initial that is empty but not null. With no
        // preferred name, nothing more is added.
        Assert.Equal("Jones, Bob ", john.FormatName_LFMP);
        Assert.Null(john.SecondaryProvider);
        Assert.Null(john.EmployedBy);
        Assert.Equal(0, john.NextApptID);
        // A row dated today at 23:59 is still picked up, because FutureAppointments compares only
        // against today's date. The finally block removes it so later runs start from the seeded
        // data.
        Scalar("insert into admin.v_Appointment (Appointment_date, Start_hour, Start_minute, Patient_id, Patient_guid) values (curdate(), 23, 59, 3, 'PAT-0003')");
        try { Assert.Single(john.FutureAppointments); }
        finally { Scalar("delete from admin.v_Appointment where Patient_id = 3"); }
    }

    [Fact]
    public void PatientNoteAndOfficeJournalAreWritten()
    {
        var bob = dp.GetPatientByID(3);
        Assert.True(bob.AppendPatientNote("First note"));
        Assert.True(bob.AppendPatientNote("Second note"));
        // The newer note is placed in front of the older one, separated by a carriage return and
        // line feed.
        Assert.StartsWith("Second note\r\nFirst note", dp.GetPatientByID(3).Note);

        var before = Convert.ToInt32(Scalar("select count(*) from admin.OfficeJournal where Patient_id = ?", 3));
        Assert.True(bob.AddOfficeJournalEntry((MiscEnums.EJournalContactType)2, "DENTIST", new DateTime(2026, 3, 4, 15, 20, 0), "Called", "Left message"));
        Assert.Equal(before + 1, Convert.ToInt32(Scalar("select count(*) from admin.OfficeJournal where Patient_id = ?", 3)));
        // The journal time is taken from the contact time formatted as hours, minutes and seconds,
        // so 15:20 is stored as 15:20:00.
        Assert.Equal("15:20:00", Scalar("select cast(Contact_time as char) from admin.OfficeJournal where Patient_id = ? order by Entry_id desc limit 1", 3));
    }

    [Fact]
    public void AppointmentEditSaveAndXml()
    {
        var appt = dp.GetAppointmentByID(3);
        // The tick count makes the reason unique, so a matching reload proves that this Save wrote
        // it.
        appt.Reason = "Exam " + DateTime.Now.Ticks;
        Assert.True(appt.Save("Patient asked for late slot"));
        var again = dp.GetAppointmentByID(3);
        Assert.Equal(appt.Reason, again.Reason);
        Assert.Equal("Patient asked for late slot", again.Note.NoteText);

        var copy = appt.FromXML(appt.ToXML());
        Assert.Equal(appt.Reason, copy.Reason);
        Assert.Equal(appt.Appointment_date, copy.Appointment_date);
    }

    [Fact]
    public void AppointmentStatusChangeAndItsErrors()
    {
        var appt = dp.GetAppointmentByID(1);
        // Picks whichever of 2 and 3 differs from the current status, so the update always changes
        // the stored value.
        byte next = (byte)(appt.Status_id == 2 ? 3 : 2);
        Assert.True(appt.UpdateStatus(next));
        Assert.Equal(next, dp.GetAppointmentByID(1).Status_id);

        var locked = dp.GetAppointmentByID(2);
        byte stored = locked.Status_id;
        Assert.Throws<DatabaseLockedException>(() => locked.UpdateStatus(1));
        // The failed update leaves the in-memory status as it was.
        Assert.Equal(stored, locked.Status_id);
        Assert.Throws<InvalidAppointmentStatusIDException>(() => dp.GetAppointmentByID(1).UpdateStatus(99));
        // Status 99 and the Any enum value are both rejected as status IDs.
        Assert.Throws<InvalidAppointmentStatusIDException>(() => dp.GetAppointmentByID(1).UpdateStatus((byte)EStatus.Any));
        var missing = dp.GetAppointmentByID(999);
        Assert.Throws<InvalidAppointmentIDException>(() => missing.UpdateStatus(1));
        missing.Appointment_id = 999;
        // Setting the ID to 999 by hand on the missing appointment still gives an invalid-ID
        // error.
        Assert.Throws<InvalidAppointmentIDException>(() => missing.UpdateStatus(2));
    }

    [Fact]
    public void AppointmentsEditedSince()
    {
        // Starting one second back captures the Save that follows. Appointment 2 is not saved here
        // and must not appear.
        var since = DateTime.Now.AddSeconds(-1);
        Assert.True(dp.GetAppointmentByID(1).Save());
        var ids = dp.GetAppointmentsEditedSince(since).Select(a => a.Appointment_id).ToList();
        Assert.Contains(1, ids);
        Assert.DoesNotContain(2, ids);
    }

    [Fact]
    public void HostCreatesPatients()
    {
        // CreatePatient and CreatePatientFromAppt are looked up on the concrete provider type by
        // reflection, since the tests call them through the interface variable.
        var create = dp.GetType().GetMethod("CreatePatient");
        var nina = (IRallatoPatient)create.Invoke(dp, new object[] { "Nina", "Carter", "DENTIST", 1 });
        // Trim removes the trailing space added when the new patient's middle initial is empty but
        // not null.
        Assert.Equal("Carter, Nina", nina.FormatName_LFM.Trim());
        Assert.Equal("Doe", nina.PriProviderLastName);
        // The link ID of 1 makes patient 1 the new patient's guarantor.
        Assert.Equal(1, nina.Guarantor.PatID);

        var fromAppt = (IRallatoPatient)dp.GetType().GetMethod("CreatePatientFromAppt").Invoke(dp, new object[] { 3, 0 });
        Assert.Equal("Nina", fromAppt.FirstName);
        // With a link ID of 0 the new patient is its own guarantor, and appointment 3 is moved
        // over to that patient.
        Assert.Equal(fromAppt.PatID, fromAppt.GuarID);
        Assert.Equal(fromAppt.PatID, dp.GetAppointmentByID(3).Patient_id);
    }
}
