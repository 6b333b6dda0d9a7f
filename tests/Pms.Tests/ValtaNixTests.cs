/*
 * Tests the launcher, the selection dialogs, the audit reader and the credential check against a
 * fake host environment. Each test gets its own temporary folder, which serves as WINDIR and holds
 * PELNERO.INF. The registry ExePath points at the host's exe folder next to the test assembly.
 * Dispose puts the registry value and WINDIR back. Launched modules append lines to launched.txt,
 * which Launched polls. Answering drives the modal dialogs from a timer while the call that opened
 * them is blocked.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Reflection.Emit;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using ValtaNix;
using Xunit;

namespace Pms.Tests
{
    /// <summary>
    /// The host's part: its exe folder (the module stand-ins the build installs in Pelnero/) named in the registry,
    /// PELNERO.INF in the Windows folder naming the database folder, and the host database (MariaDB, .ci/services).
    /// </summary>
    public class ValtaNixTests : IDisposable
    {
        /// <summary>
        /// The key is opened with CreateSubKey throughout, which opens it or creates it if it is
        /// absent.
        /// </summary>
        const string GeneralKey = @"Software\Pelnero Dental Systems, Inc.\Pelnero\General";
        /// <summary>
        /// The folder is unique for each test instance. It ends in a slash because file paths are
        /// built from it by plain concatenation.
        /// </summary>
        readonly string _dir = Path.Combine(Path.GetTempPath(), "pms002-" + Guid.NewGuid().ToString("N")) + "/";
        readonly string _exe = Path.GetDirectoryName(typeof(ValtaNixTests).Assembly.Location) + "/Pelnero/";
        /// <summary>
        /// The ExePath found before the test is kept so Dispose can restore it, or remove it if it
        /// was null.
        /// </summary>
        readonly object _oldExePath = Registry.CurrentUser.CreateSubKey(GeneralKey).GetValue("ExePath");
        readonly string _oldWinDir = Environment.GetEnvironmentVariable("WINDIR");

        /// <summary>
        /// WINDIR is redirected so that PELNERO.INF is read from the temp folder. The stale
        /// launched.txt is deleted so Launched sees only this test's lines.
        /// </summary>
        public ValtaNixTests()
        {
            Directory.CreateDirectory(_dir);
            Registry.CurrentUser.CreateSubKey(GeneralKey).SetValue("ExePath", _exe);
            Environment.SetEnvironmentVariable("WINDIR", _dir);
            Inf("ApptBook", _dir);
            File.Delete(_exe + "launched.txt");
        }

        public void Dispose()
        {
            // DeleteValue with false does not throw when the value was never there.
            if (_oldExePath != null) Registry.CurrentUser.CreateSubKey(GeneralKey).SetValue("ExePath", _oldExePath);
            else Registry.CurrentUser.CreateSubKey(GeneralKey).DeleteValue("ExePath", false);
            Environment.SetEnvironmentVariable("WINDIR", _oldWinDir);
            File.Delete(_exe + "launched.txt");
            // The temp folder is removed recursively, together with any INF, audit file or
            // assembly a test wrote into it.
            Directory.Delete(_dir, true);
        }

        void Inf(string apptBook, string dbCommon)
        {
            // The [General] key 4 gives the appointment book's executable name. For example,
            // Inf("Appt", ...) leads to the line "Appt.exe /APPTID7". DbCommon under [Paths] is
            // the database folder.
            File.WriteAllText(_dir + "PELNERO.INF", "[General]\n4=" + apptBook + "\n[Paths]\nDbCommon=" + dbCommon + "\n");
        }

        /// <summary>The lines the started module stand-ins recorded (they run on their own, in any order).</summary>
        List<string> Launched(int count)
        {
            // Polls for up to 100 × 50 ms, about five seconds, until the file holds count lines.
            // If the file never appears, the ReadAllLines below throws.
            for (int i = 0; i < 100 && (!File.Exists(_exe + "launched.txt") || File.ReadAllLines(_exe + "launched.txt").Length < count); i++)
                Thread.Sleep(50);
            // The extra pause gives any unexpected extra lines time to land, so an equality check
            // on the list can catch them.
            Thread.Sleep(100);
            // An ordinal sort fixes the order, and uppercase sorts before lowercase. For example,
            // "Ledger.exe /ID2" comes before "apptbook.exe /OAID2".
            return File.ReadAllLines(_exe + "launched.txt").OrderBy(l => l, StringComparer.Ordinal).ToList();
        }

        /// <summary>
        /// Runs action while a timer answers the dialog it opens: selects the row whose first cell is pick and presses
        /// OK, or presses Cancel when pick is null. Returns the dialog's rows.
        /// </summary>
        static List<string> Answering(string pick, Action action)
        {
            var rows = new List<string>();
            // A WinForms timer ticks on the UI thread, so it still fires inside the message loop
            // ShowDialog runs while action is blocked.
            var timer = new System.Windows.Forms.Timer { Interval = 100 };
            timer.Tick += delegate
            {
                // OpenForms is copied first, because clicking a button closes the form and changes
                // the collection during the loop.
                foreach (Form f in new ArrayList(Application.OpenForms))
                    if (f.Modal && timer.Enabled)
                    {
                        // The timer is stopped before the answer is given. The Enabled check then
                        // keeps a second form in the same tick from being handled.
                        timer.Stop();
                        // Each dialog is expected to hold exactly one ListView. Each row is
                        // recorded as its cells joined by " | ", and it is selected only if its
                        // first cell equals pick.
                        foreach (ListViewItem i in f.Controls.OfType<ListView>().Single().Items)
                        {
                            rows.Add(string.Join(" | ", i.SubItems.Cast<ListViewItem.ListViewSubItem>().Select(s => s.Text)));
                            i.Selected = i.Text == pick;
                        }
                        ((Button)(pick == null ? f.CancelButton : f.AcceptButton)).PerformClick();
                    }
            };
            timer.Start();
            // If action opens no dialog, the tick never matches and the returned list is empty.
            // MoreInfo relies on this for an unknown patient.
            try { action(); } finally { timer.Stop(); timer.Dispose(); }
            return rows;
        }

        [Fact]
        public void ModulesStartWithTheirExecutableAndPatient()
        {
            // An unknown patient guid still starts the module. It gets an empty argument, hence
            // the trailing space in "Document.Center.exe ".
            Assert.True(Launcher.LaunchPelneroApp(EModules.Ledger, "PAT-0002"));
            Assert.True(Launcher.LaunchPelneroApp(EModules.ApptBook, "PAT-0002"));
            Assert.True(Launcher.LaunchPelneroApp(EModules.DocumentCenter, "NO-SUCH-GUID"));
            // Enews reports false and records nothing, which is why exactly three lines are
            // expected.
            Assert.False(Launcher.LaunchPelneroApp(EModules.Enews, "PAT-0002"));
            Assert.Equal(new[] { "Document.Center.exe ", "Ledger.exe /ID2", "apptbook.exe /OAID2" }, Launched(3));
        }

        [Fact]
        public void LaunchingResolvesHostLibrariesFromTheExeFolder()
        {
            // A host library that lies only in the host's exe folder.
            Registry.CurrentUser.CreateSubKey(GeneralKey).SetValue("ExePath", _dir);
            string name = "HostOnly" + Guid.NewGuid().ToString("N");
            var ab = AppDomain.CurrentDomain.DefineDynamicAssembly(new AssemblyName(name), AssemblyBuilderAccess.Save, _dir);
            ab.DefineDynamicModule(name, name + ".dll");
            ab.Save(name + ".dll");
            Assert.Throws<FileNotFoundException>(() => Assembly.Load(name));
            // What Launcher does around its calls into the host's libraries.
            var overrider = (IDisposable)Activator.CreateInstance(typeof(Launcher).Assembly.GetType("ValtaNix.WorkingDirOverrider"), true);
            Assert.Equal(_dir + name + ".dll", Assembly.Load(name).Location);
            overrider.Dispose();
        }

        [Fact]
        public void AppointmentBookOpensAtAnAppointment()
        {
            Inf("Appt", _dir);
            Assert.True(Launcher.LaunchApptBookForApptId(7));
            Assert.Equal(new[] { "Appt.exe /APPTID7" }, Launched(1));
        }

        [Fact]
        public void PatientAndGuarantorDialogsReturnTheChoice()
        {
            string chosen = null;
            // With false, the dialog lists the other patients and returns the chosen patient's
            // guid. The rows show name, chart number and a short date in the current culture.
            var rows = Answering("Jones, Bob", () => chosen = CommonForms.SelectPatient("PAT-0002", false));
            Assert.Equal("PAT-0003", chosen);
            Assert.Contains("Smith, Mary | C002 | " + new DateTime(2010, 7, 1).ToShortDateString(), rows);
            Answering(null, () => chosen = CommonForms.SelectPatient("PAT-0002", false));
            // Cancel gives an empty string, not null.
            Assert.Equal("", chosen);

            // With true, the dialog lists possible guarantors and leaves out some patients shown
            // in the other mode.
            rows = Answering("Smith, John", () => chosen = CommonForms.SelectPatient("PAT-0002", true));
            Assert.Equal("PAT-0001", chosen);
            Assert.DoesNotContain(rows, r => r.StartsWith("Smith, Mary"));
            // Keeping the guarantor passed in is no change.
            Answering("Smith, John", () => chosen = CommonForms.SelectPatient("PAT-0001", true));
            Assert.Equal("", chosen);
        }

        [Fact]
        public void MoreInfoShowsTheKnownPatientOnly()
        {
            // MoreInfo's rows are label and value pairs.
            var rows = Answering("Name", () => CommonForms.MoreInfo("PAT-0001"));
            Assert.Contains("Name | Smith, John (Jack)", rows);
            Assert.Contains("Primary provider | Jane Doe", rows);
            Assert.Empty(Answering("Name", () => CommonForms.MoreInfo("NO-SUCH-GUID")));
        }

        [Fact]
        public void ProviderDialogReturnsTheChoice()
        {
            string chosen = null;
            var rows = Answering("ORTHO1", () => chosen = CommonForms.SelectProvider("DENTIST"));
            Assert.Equal("ORTHO1", chosen);
            Assert.Contains("DENTIST | Doe, Jane", rows);
            Answering(null, () => chosen = CommonForms.SelectProvider("DENTIST"));
            Assert.Equal("", chosen);
        }

        [Fact]
        public void AuditEntriesAreReadByDateRangeUserAndType()
        {
            // Each audit line holds, separated by pipes: id, date, time, type, user, procedure and
            // text. Records 1 and 5 fall just outside the range.
            File.WriteAllText(_dir + "AUDIT.TXT", "1|20261130|800|2|FRONT1|0|before\n2|20261201|900|2|FRONT1|0|first day\n" +
                "3|20261210|1000|5|dentist|17|Procedure D1110 posted\n4|20261231|1700|2|DENTIST|0|last day\n5|20270101|800|2|FRONT1|0|after\n");
            Func<AuditRec[], string> ids = recs => string.Join(",", recs.Select(r => r.AuditId));
            // Both range ends are inclusive. A null user with type -1 applies no filter, so
            // records 2, 3 and 4 come back.
            Assert.Equal("2,3,4", ids(AuditReader.ReadAuditEntries(20261201, 20261231, null, -1)));
            // The user match ignores case, so "Dentist" finds both "dentist" and "DENTIST".
            Assert.Equal("3,4", ids(AuditReader.ReadAuditEntries(20261201, 20261231, "Dentist", -1)));
            // An empty user also means any user. Type 2 keeps records 2 and 4.
            Assert.Equal("2,4", ids(AuditReader.ReadAuditEntries(20261201, 20261231, "", 2)));
            AuditRec rec = AuditReader.ReadAuditEntries(20261201, 20261231, "", 5).Single();
            // The numeric fields are parsed to integers, while the user keeps the case it was
            // stored with.
            Assert.Equal(new object[] { 20261210, 1000, 5, "dentist", 17, "Procedure D1110 posted" },
                new object[] { rec.Date, rec.Time, rec.Type, rec.UserID, rec.ProcedureRec, rec.Data });
        }

        [Fact]
        public void CredentialsAreCheckedOverOdbc()
        {
            // The DSN alone, with no UID or PWD, passes the check. Adding a wrong password makes
            // it fail.
            Assert.True(HelperStuff.ValidateClientCreditals("DSN=Rallato"));
            Assert.False(HelperStuff.ValidateClientCreditals("DSN=Rallato;UID=rallato;PWD=wrong"));
            // No database folder: the native database layer does not start.
            Inf("ApptBook", _dir + "missing");
            Assert.False(HelperStuff.ValidateClientCreditals("DSN=Rallato"));
        }
    }
}
