/*
 * Database helpers: one maps a patient GUID to a numeric patient id, and the other checks an ODBC
 * connection string by running a query against it. Both initialize the native database layer
 * before doing any work.
 */
using System;
using System.Linq;

namespace ValtaNix
{
    using System;
    using System.Data.Odbc;
    using System.Runtime.CompilerServices;
    using System.Runtime.Versioning;

    public class HelperStuff
    {
        private HelperStuff()
        {
        }

        internal static Int32 ConvertGuidToPatId(String GUID)
        {

            Int32 PatId = 0;

            try
            {
                // Initialization happens on every call, before the blank check. A failure, a blank
                // GUID or an unknown GUID all leave the result at 0.
                NativeMethods.RALLATO_InitializeDB();
                if (String.IsNullOrWhiteSpace(GUID) == false)
                {
                    Rallato.PORep.FamilyFile.SmallPatientRecord patrec = Rallato.PORep.FamilyFile.SmallPatientRecord.LoadByGUID(GUID);
                    if (patrec != null)
                    {
                        PatId = patrec.PatientId;
                    }
                }
            }
            catch (Exception exp)
            {
                System.Console.WriteLine("Error getting pelnero patient id from GUID : " + exp.Message);
            }
            return PatId;
        }

        public static bool ValidateClientCreditals(string connectionString)
        {
            OdbcConnection DCon = new OdbcConnection();
            DCon.ConnectionString = connectionString;
            bool isValid = false;
            try
            {
                // A zero return from the native initialization skips the query and leaves the
                // result false.
                if (NativeMethods.RALLATO_InitializeDB() != 0)
                {
                    DCon.Open();
                    OdbcCommand DCommand = new OdbcCommand("Select * from admin.Options where optionkey = 'DatabaseGUID'", DCon);
                    OdbcDataReader DReader = DCommand.ExecuteReader();
                    DReader.Read();
                    // Success means the query ran without an OdbcException. The result of Read is
                    // not checked, so an empty result still counts.
                    isValid = true;
                    DReader.Close();
                }
            }
            catch (OdbcException exp)
            {
                System.Console.WriteLine("ValidateClientCreditals threw exception = Source:{0}", exp.Message);
            }
            DCon.Close();
            return isValid;
        }
    }
}
