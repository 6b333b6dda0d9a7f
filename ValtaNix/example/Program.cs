// The host's part for ValtaNix: the host is installed in the folder Pelnero beside this program (its module
// executables are there), the registry names that exe folder, the Windows folder ($WINDIR) holds PELNERO.INF, which
// names the database folder holding the audit log. Then an integrator's calls.
using System;
using System.IO;
using System.Threading;
using Microsoft.Win32;
using ValtaNix;

class Program
{
    static void Main()
    {
        string host = AppDomain.CurrentDomain.BaseDirectory + "Pelnero/";
        Registry.CurrentUser.CreateSubKey(@"Software\Pelnero Dental Systems, Inc.\Pelnero\General").SetValue("ExePath", host);
        Environment.SetEnvironmentVariable("WINDIR", host);
        File.WriteAllText(host + "PELNERO.INF", "[General]\n4=ApptBook\n[Paths]\nDbCommon=" + host + "\n");
        File.WriteAllText(host + "AUDIT.TXT", "1|20261214|905|2|FRONT1|0|Patient 2 address changed\n2|20261215|1030|5|DENTIST|17|Procedure D1110 posted\n");
        File.Delete(host + "launched.txt");

        Console.WriteLine("Ledger on PAT-0002: " + Launcher.LaunchPelneroApp(EModules.Ledger, "PAT-0002"));
        Console.WriteLine("Appointment book on PAT-0002: " + Launcher.LaunchPelneroApp(EModules.ApptBook, "PAT-0002"));
        Console.WriteLine("Appointment book at appointment 1: " + Launcher.LaunchApptBookForApptId(1));
        Console.WriteLine("Enews (no executable): " + Launcher.LaunchPelneroApp(EModules.Enews, "PAT-0002"));
        Thread.Sleep(1000);
        Console.Write("Started:\n" + File.ReadAllText(host + "launched.txt"));

        foreach (AuditRec r in AuditReader.ReadAuditEntries(20261201, 20261231, "dentist", -1))
            Console.WriteLine("Audit {0}: {1} {2} type {3} by {4}: {5}", r.AuditId, r.Date, r.Time, r.Type, r.UserID, r.Data);
        Console.WriteLine("Credentials DSN=Rallato: " + HelperStuff.ValidateClientCreditals("DSN=Rallato"));

        Console.WriteLine("Chosen patient: " + CommonForms.SelectPatient("PAT-0002", false));
        Console.WriteLine("Chosen guarantor: " + CommonForms.SelectPatient("PAT-0002", true));
        CommonForms.MoreInfo("PAT-0001");
        Console.WriteLine("Chosen provider: " + CommonForms.SelectProvider("DENTIST"));
    }
}
