// A third-party plug-in's part: ask the host's data API for a patient, the patient's links, a claim and
// the appointments edited lately, and add a note. Usage: PluginExample.exe [user password [patientId]]
using System;
using System.Linq;
using ValtaNix.Common;

static class Program
{
    static void Main(string[] args)
    {
        var dp = DataManager.Create(args.Length > 1 ? args[0] : "rallato", args.Length > 1 ? args[1] : "rallato");
        dp.OpenConnection();
        var p = dp.GetPatientByID(args.Length > 2 ? int.Parse(args[2]) : 1);
        Console.WriteLine("Patient:    {0} (#{1}), guarantor {2}", p.FormatName_LFMP, p.PatID, p.Guarantor.FormatName_LFM);
        Console.WriteLine("Provider:   {0}", p.PrimaryProvider == null ? "-" : p.PrimaryProvider.LastName);
        Console.WriteLine("Insurance:  {0}", p.PrimaryDentalInsurance == null ? "-" : p.PrimaryDentalInsurance.Name);
        Console.WriteLine("Next appt:  {0:yyyy-MM-dd HH:mm} (#{1})", p.NextApptDate, p.NextApptID);
        foreach (var c in dp.LoadAll<ValtaNix.Common.Interfaces.IRallatoClaims>().Where(c => c._patient_patid == p.PatID))
            Console.WriteLine("Claim:      {0} to {1}, {2} procedure(s)", c._claim_guid, c._inscarrier_insconame, c._claim_procedures.Count);
        Console.WriteLine("Note added: {0}", p.AppendPatientNote("Seen by plug-in " + DateTime.Now.ToString("s")));
        Console.WriteLine("Edited in the last day: {0} appointment(s)", dp.GetAppointmentsEditedSince(DateTime.Now.AddDays(-1)).Count);
        dp.CloseConnection();
    }
}
