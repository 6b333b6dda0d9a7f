/*
 * Supplies an IWebProxy whose address, credentials and bypass list are read from application
 * settings on every call, not cached. Each member catches any exception, writes it to standard
 * error and falls back to default network credentials, a null proxy, or no bypass.
 */
using ConfigurableProxy.Properties;
using System;
using System.Net;

namespace ConfigurableProxy
{
    public class Default : IWebProxy
    {
        public ICredentials Credentials
        {
            get
            {
                try
                {
                    string proxyUser = Settings.Default.proxyUser;
                    string proxyPassword = Settings.Default.proxyPassword;
                    string proxyDomain = Settings.Default.proxyDomain;

                    // A null or empty domain selects the two-argument constructor, so the
                    // credential carries no domain.
                    if (string.IsNullOrEmpty(proxyDomain))
                        return new NetworkCredential(proxyUser, proxyPassword);
                    else
                        return new NetworkCredential(proxyUser, proxyPassword, proxyDomain);
                }
                catch (Exception ex)
                {
                    Console.Error.WriteLine(ex);
                    Console.Error.WriteLine("Returning default network credentials");
                    return CredentialCache.DefaultNetworkCredentials;
                }
            }
            // Assigned credentials are discarded, and the getter rebuilds them from settings.
            set
            {
            }
        }

        public Uri GetProxy(Uri destination)
        {
            try
            {
                // The destination is ignored, so every request gets the same configured address.
                // An empty or malformed address throws and takes the fallback.
                return new Uri(Settings.Default.proxyAddress);
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex);
                Console.Error.WriteLine("Returning null proxy");
                return null;
            }
        }

        public bool IsBypassed(Uri host)
        {
            try
            {
                string proxyBypass = Settings.Default.proxyBypass;
                if (!string.IsNullOrEmpty(proxyBypass))
                {
                    string[] excludes = proxyBypass.Split(',');
                    if (System.Linq.Enumerable.Contains(excludes, host.ToString()))
                        return true;

                    return false;
                }

                return false;
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex);
                Console.Error.WriteLine("Returning false");
                return false;
            }
        }
    }
}
