/*
 * Starts module executables through RallatoLauncherFuncs, choosing the file name from a module
 * value and passing a patient or appointment id on the command line. Patient GUIDs become numeric
 * ids through HelperStuff.ConvertGuidToPatId. In both methods a WorkingDirOverrider is created
 * first, so its assembly resolver is attached while the lookups and the launch run.
 * RestoreOrginalWorkingDir then detaches it. The appointment book file name depends on a settings
 * lookup that both methods make. Exceptions are logged to the console instead of thrown.
 */
using Rallato.PORep.Misc.SelectPatient;
using Rallato.Shared.Nondb;
using System;

namespace ValtaNix
{
    public class Launcher
    {
        private Launcher()
        {
        }

        /// <summary>
        /// Returns true only when a module with a known executable was chosen and the launcher call
        /// reported success.
        /// </summary>
        public static bool LaunchPelneroApp(EModules startupModule, String startupPatientGuid)
        {
            Int32 PatId;
            String ExeCommandLine;
            Boolean LaunchResult = false;
            String ExeName="";
            
            try
            {
                WorkingDirOverrider o = new WorkingDirOverrider();

                PatId = ValtaNix.HelperStuff.ConvertGuidToPatId(startupPatientGuid);

                // A zero id, from a blank or unknown GUID, gives an empty command line, while
                // patient 42 gives "/ID42".
                if (PatId != 0)
                {
                    ExeCommandLine = "/ID" + PatId.ToString();
                }
                else
                {
                    ExeCommandLine = "";
                }
            
                ExeName = "";
                switch (startupModule)
                {
                    case EModules.Ledger:
                        ExeName = "Ledger.exe";
                        break;
                    case EModules.Office:
                        ExeName = "Office.exe";
                        break;
                    case EModules.FamilyFile:
                        ExeName = "famfile.exe";
                        break;
                    case EModules.ApptBook:
                        // The appointment book takes its patient under /OAID instead, so 42 gives
                        // "/OAID42".
                        if (PatId != 0)
                        {
                            ExeCommandLine = "/OAID" + PatId.ToString();
                        }
                        else
                        {
                            ExeCommandLine = "" ;
                        }
                        // Only an exact "ApptBook" result selects apptbook.exe, and any other text
                        // selects Appt.exe.
                        if( RegFuncs.GetInfString("General","4", "ApptBook") == "ApptBook")
                        {
                            ExeName = "apptbook.exe";
                        }
                        else
                        {
                            ExeName = "Appt.exe";
                        }
                        break;
                    // These modules, and any value not listed, leave ExeName empty, so nothing is
                    // launched and false is returned.
                    case EModules.IpmsCentral:
                        break;
                    case EModules.Chart:
                        ExeName = "chart.exe";
                        break;
                    case EModules.AutoAttach:
                        break;
                    case EModules.Enews:
                        break;
                    case EModules.Tracking:
                        break;
                    case EModules.Log:
                        break;
                    case EModules.TxPlanner:
                        ExeName = "txPlanner.exe";
                        break;
                    case EModules.Perio:
                        ExeName = "Perio.exe";
                        break;
                    case EModules.Presenter:
                        ExeName = "presenter.exe";
                        break;
                    case EModules.DocumentCenter:
                        ExeName = "Document.Center.exe";
                        break;
                    case EModules.QuickLaunch:
                        break;
                    case EModules.Questionnaire:
                        ExeName = "Questionnaire.exe"; break;
                    default:
                        break;
                }

                if ( ExeName != "")
                {

                    LaunchResult = RallatoLauncherFuncs.LaunchPelneroApp(ExeName, ExeCommandLine);
                }

                o.RestoreOrginalWorkingDir();
            }
            catch (Exception exp)
            {
                System.Console.WriteLine("Error launching module : " + exp.Message);
            }

            return LaunchResult;
        }

        /// <summary>
        /// Always starts the appointment book with /APPTID, with the same executable choice as
        /// LaunchPelneroApp.
        /// </summary>
        public static bool LaunchApptBookForApptId(Int32 AppointmentId)
        {
            String ExeName;
            Boolean LaunchResult = false;
            try
            {
                WorkingDirOverrider o = new WorkingDirOverrider();
   			
                ExeName = "";
                if( RegFuncs.GetInfString("General","4", "ApptBook") == "ApptBook")
                {
                    ExeName = "apptbook.exe";
                }
                else
                {
                    ExeName = "Appt.exe";
                }

                // The id is appended in decimal, so 1234 gives "/APPTID1234".
                String CommandLine = "/APPTID" + AppointmentId.ToString();
                LaunchResult = RallatoLauncherFuncs.LaunchPelneroApp(ExeName, CommandLine);
                o.RestoreOrginalWorkingDir();
            }
            catch (Exception exp)
            {
                System.Console.WriteLine("Error launching appointment book : " + exp.Message);
            }
            return LaunchResult;
        }
    }
}
