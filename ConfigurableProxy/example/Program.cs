// Example host of ConfigurableProxy: App.config plugs ConfigurableProxy.Default in as the default
// proxy and names the proxy in its settings; this program only makes a web request.
using System;
using System.IO;
using System.Net;

class Program
{
    static int Main(string[] args)
    {
        var url = args.Length > 0 ? args[0] : "http://example.invalid/";
        // Mono reads <defaultProxy> but not its <module>: plug the module in as .NET Framework would.
        if (!(WebRequest.DefaultWebProxy is ConfigurableProxy.Default))
            WebRequest.DefaultWebProxy = new ConfigurableProxy.Default();
        try
        {
            using (var response = WebRequest.Create(url).GetResponse())
            using (var reader = new StreamReader(response.GetResponseStream()))
                Console.WriteLine(reader.ReadToEnd());
            return 0;
        }
        catch (WebException ex)
        {
            Console.Error.WriteLine(ex.Message);
            return 1;
        }
    }
}
