using Microsoft.Win32;
using System;
using System.Linq;
using System.Reflection;

namespace ValtaNix
{
    /// <summary>
    /// This is a utility class to make valtaNix's run in arbitray working directories.
    /// To use, create an instance of this class in a using, e.g.
    /// using (WorkingDirOverrider x = new WorkingDirOverrider())
    /// {
    ///    valtanix.api.dothing();
    /// }
    /// </summary>
    internal class WorkingDirOverrider : IDisposable
    {
        private string _PelneroExePath;

        /// <summary>
        /// Attaches the resolver that loads the practice libraries from the install folder.
        /// </summary>
        public WorkingDirOverrider()
        {
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(CurrentDomain_AssemblyResolve);
        }

        /// <summary>
        /// Must remove the same static handler that was added, otherwise later resolution failures
        /// in this AppDomain keep probing the install folder.
        /// </summary>
        private void DetachAssemblyResolver()
        {
            AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(CurrentDomain_AssemblyResolve);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // get rid of managed resources
                DetachAssemblyResolver();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        
        /// <summary>
        /// Despite its name, this only detaches the resolver, just as Dispose does.
        /// </summary>
        public void RestoreOrginalWorkingDir()
        {
            AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(CurrentDomain_AssemblyResolve);
        }

        /// <summary>
        /// Called only when normal probing fails; tries assemblies already loaded, then the install
        /// folder.
        /// </summary>
        static Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            try
            {
                // The requested assembly name is in it's *full* form, which looks like this, so we have to split it
                //Rallato.Common, Version=2.0.0.0, Culture=neutral, PublicKeyToken=9c3b508a87c8db21, processorArchitecture=MSIL

                var requestedAssemblyParts = args.Name.Split(',');
                // Satellite resource assemblies are skipped so missing localized resources fall
                // back rather than loading a wrong file.
                if (!requestedAssemblyParts[0].EndsWith(".resources"))
                {
                    var assemblies = AppDomain.CurrentDomain.GetAssemblies();

                    for (int i = 0; i < assemblies.Length; i++)
                    {
                        // Matching on the full name reuses an already loaded copy rather than
                        // loading a second one.
                        if (assemblies[i].FullName.Equals(args.Name))
                        {
                            return assemblies[i];
                        }
                    }
                    // load pure assembly name from full assembly name
                    return Assembly.LoadFrom(GetPelneroExePath() + requestedAssemblyParts[0] + ".dll");
                }
            }
            catch (Exception)
            {
            }
            // Returning null lets the runtime report its usual load failure.
            return null;
        }
        
        static string GetPelneroExePath()
        {
            // The default already ends with a backslash to fit the concatenation in the resolver.
            return GetAppSettingsString("General", "ExePath", @"C:\Program Files\Pelnero\");
        }

        #region RegistryStuff

        /// <summary>
        /// Returns null when the key or value is missing or reading fails, so callers fall back to
        /// the next source.
        /// </summary>
        static object GetRegistryObject(RegistryKey HiveKey, string strSection, string strValue)
        {
            string cKey = "Software\\Pelnero Dental Systems, Inc.\\Pelnero\\";
            try
            {
                RegistryKey tAppKey = HiveKey.OpenSubKey(cKey + strSection);
                if (tAppKey != null)
                {
                    object tReturn = tAppKey.GetValue(strValue);
                    if (tReturn != null)
                    {
                        tAppKey.Close();
                        return tReturn;
                    }

                    tAppKey.Close();
                }
            }
            catch (Exception)
            {
            }

            return null;
        }

        /// <summary>
        /// The per-user setting wins over the machine-wide one, and strDefault is used only when
        /// neither exists.
        /// </summary>
        static string GetAppSettingsString(string strSection, string strValue, string strDefault)
        {
            object regObj = GetRegistryObject(Registry.CurrentUser, strSection, strValue);
            if (regObj != null)
            {
                return regObj.ToString();
            }

            regObj = GetRegistryObject(Registry.LocalMachine, strSection, strValue);
            if (regObj != null)
            {
                return regObj.ToString();
            }

            return strDefault;
        }

        #endregion

    }
}
