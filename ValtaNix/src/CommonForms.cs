/*
 * Opens patient, guarantor, more-information and provider dialogs, starting each from an
 * identifier passed in and returning the user's choice as a string. Patient GUIDs are first turned
 * into numeric ids through HelperStuff.ConvertGuidToPatId. Each method catches exceptions and logs
 * them to the console rather than throwing, and the string-returning ones then give an empty
 * string.
 */
using System;
using System.Linq;

using Rallato.Shared.Forms;
using Rallato.PORep.Misc.SelectPatient;
using Rallato.POAssist;

namespace ValtaNix
{
    public class CommonForms
    {
        private CommonForms()
        {
        }

        public static String SelectPatient(String initalPatientGuid, Boolean guarantorMode)
        {
            Boolean retValue = true;
            String PatId = "";
            Patient pat = null;
            Int32 initialPatId;

            try
            {
                initialPatId = ValtaNix.HelperStuff.ConvertGuidToPatId(initalPatientGuid);
                pat = new Patient(initialPatId);
                // retValue is always true here, so this branch runs when guarantorMode is true.
                if (guarantorMode == retValue)
                {
                    int GuarId = initialPatId;
                    SelectGuarantor.Launch(ref GuarId);
                    // Only a guarantor different from the starting patient yields an identifier;
                    // keeping the same id returns an empty string.
                    if (initialPatId != GuarId)
                    {
                        pat.Select(GuarId);
                        PatId = pat.PatientIdentifier;
                    }
                }
                else
                {
                    Boolean aborted = false;
                    // Only an OK result that was not aborted yields an identifier; every other
                    // combination returns an empty string.
                    if (SelectPatientForm.Launch(ref pat, ref aborted, "") == SelectPatientForm.ReturnValueEnum.OK && aborted != retValue)
                    {
                        PatId = pat.PatientIdentifier;
                    }
                }
            }
            catch (Exception exp)
            {
                System.Console.WriteLine("Error launching select patient dialog : " + exp.Message);
            }
            return PatId;
        }

        public static void MoreInfo(String initalPatientGuid)
        {
            try
            {
                SelectPatientRecord spr;
                spr = new Rallato.PORep.Misc.SelectPatient.SelectPatientRecord(HelperStuff.ConvertGuidToPatId(initalPatientGuid));
                // ConvertGuidToPatId yields 0 for a blank or unknown GUID, and the dialog is shown
                // only when the loaded record's PatientId is nonzero.
                if (spr.PatientId != 0)
                {
                    Rallato.Shared.Forms.MoreInformationForm.Launch(spr);
                }
            }
            catch (Exception exp)
            {
                System.Console.WriteLine("Error launching more info dialog : " + exp.Message);
            }
        }

        public static String SelectProvider(String initialProvider)
        {
            String PId;
            Provider pr = null;
            PId = "";
            try
            {
                // The dialog starts from initialProvider, and the chosen provider comes back
                // through the same ref variable.
                pr = new Provider(initialProvider);
                // Any result other than Success leaves PId as the empty string.
                if (SelectProviderForm.Launch(ref pr) == SelectProviderForm.EProvSelectResult.Success)
                {
                    PId = pr.ProviderId;
                }
            }
            catch (Exception exp)
            {
                System.Console.WriteLine("Error launching select provider dialog : " + exp.Message);
            }

            return PId;
        }

    }

}
