using System.Linq;
using System.Text;
using ValtaNix.Common.Interfaces;

namespace ValtaNix.Common
{
    /// <summary>
    /// Only static factories are used. The private constructor stops instances from being created.
    /// </summary>
    public class DataManager
    {
        DataManager()
        {
        }

        /// <summary>
        /// Create an instance of the data provider used to perform queries and connections to the rallato database
        /// </summary>
        /// <param name="user">The RALLATO user</param>
        /// <param name="password">The associated RALLATO user's password</param>
        /// <returns>An initialized and verified data provider</returns>
        public static IRallatoDataProvider Create(string user, string password)
        {
            return new RallatoDataProvider(user, password);
        }

        [System.Runtime.InteropServices.DllImport("FddUtils.dll")]
        private static extern int FDD_GetDecryptedConString(
            [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)]
            string user,
            [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)]
            string password,
            [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)]
            string encryptedstring,
            System.Text.StringBuilder decryptedstring,
            int buffer);

        /// <summary>
        /// Create an instance of the data provider from an encrypted connection string
        /// </summary>
        /// <returns>The data provider, or null if the connection string could not be decrypted</returns>
        public static IRallatoDataProvider Create(string user, string password, string encryptedConString)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder(512);
            int result = 0;
            result = FDD_GetDecryptedConString(user, password, encryptedConString, sb, 512);
            if (result != -1)
            {
                return new RallatoDataProvider(sb.ToString());
            }
            else
            {
                return null;
            }
        }
    }
}
