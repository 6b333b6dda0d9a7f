/*
 * Checks that requests made by the example program follow the proxy settings in its config file.
 * Two loopback listeners pose as the proxy and as a server reached directly, and each records the
 * request heads it receives on a background thread. Run writes the config into a temp folder
 * beside copies of the example and the module, then runs the example under mono once per URL,
 * waiting for each process to exit. The test then compares the recorded heads.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Xunit;

// The proxy module is plugged in through a program's config file, so each test runs the
// requests in an AppDomain whose config file names the module and the proxy settings.
public class ConfigurableProxyTests
{
    /// <summary>
    /// Filled by string.Format: {0} is the proxy port, {1} the port of the one bypass entry and {2}
    /// the proxy domain. The XML uses single quotes and holds no other braces; a literal brace
    /// added here would make string.Format throw.
    /// </summary>
    const string Config = @"<?xml version='1.0' encoding='utf-8'?>
<configuration>
  <configSections>
    <sectionGroup name='applicationSettings' type='System.Configuration.ApplicationSettingsGroup, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089'>
      <section name='ConfigurableProxy.Properties.Settings' type='System.Configuration.ClientSettingsSection, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089' />
    </sectionGroup>
  </configSections>
  <system.net><defaultProxy><module type='ConfigurableProxy.Default, ConfigurableProxy' /></defaultProxy></system.net>
  <applicationSettings><ConfigurableProxy.Properties.Settings>
    <setting name='proxyUser' serializeAs='String'><value>alice</value></setting>
    <setting name='proxyPassword' serializeAs='String'><value>secret</value></setting>
    <setting name='proxyDomain' serializeAs='String'><value>{2}</value></setting>
    <setting name='proxyAddress' serializeAs='String'><value>http://127.0.0.1:{0}/</value></setting>
    <setting name='proxyBypass' serializeAs='String'><value>http://127.0.0.1:{1}/</value></setting>
  </ConfigurableProxy.Properties.Settings></applicationSettings>
</configuration>";

    // Answers like a proxy that asks for Basic credentials; records each request's head.
    static List<string> Serve(TcpListener listener, int count)
    {
        // Returned at once while the thread is still filling it, so it may only be read after the
        // requests have been answered; the lock guards the adds made on the server thread.
        var heads = new List<string>();
        new Thread(() =>
        {
            for (int i = 0; i < count; i++)
                using (var client = listener.AcceptTcpClient())
                {
                    var stream = client.GetStream();
                    var buffer = new byte[8192];
                    var head = Encoding.ASCII.GetString(buffer, 0, stream.Read(buffer, 0, buffer.Length));
                    lock (heads) heads.Add(head);
                    // A request that carries Proxy-Authorization, or that is not in absolute "GET
                    // http" form (a direct request), gets 200 with body "ok". A proxied request
                    // without credentials gets 407 with a Basic challenge, and the client sends it
                    // again with credentials. Connection: close makes every request a new accepted
                    // connection.
                    var reply = head.Contains("Proxy-Authorization") || !head.StartsWith("GET http")
                        ? "HTTP/1.1 200 OK\r\nContent-Length: 2\r\nConnection: close\r\n\r\nok"
                        : "HTTP/1.1 407 Proxy Authentication Required\r\nProxy-Authenticate: Basic realm=\"p\"\r\nContent-Length: 0\r\nConnection: close\r\n\r\n";
                    var bytes = Encoding.ASCII.GetBytes(reply);
                    stream.Write(bytes, 0, bytes.Length);
                }
        }) { IsBackground = true }.Start();
        return heads;
    }

    // Runs the example program (ProxyExample.exe) with a config file naming the module and settings.
    static string Run(int proxyPort, int directPort, string domain, params string[] urls)
    {
        var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "proxy" + proxyPort)).FullName;
        var bin = Path.GetDirectoryName(typeof(ConfigurableProxyTests).Assembly.Location);
        foreach (var name in new[] { "ProxyExample.exe", "ConfigurableProxy.dll" })
            File.Copy(Path.Combine(bin, name), Path.Combine(dir, name), true);
        // Named after the executable so the runtime loads it as that program's config file.
        File.WriteAllText(Path.Combine(dir, "ProxyExample.exe.config"), string.Format(Config, proxyPort, directPort, domain));
        var output = new StringBuilder();
        foreach (var url in urls)
            using (var process = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("mono", "\"" + Path.Combine(dir, "ProxyExample.exe") + "\" " + url)
                { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true }))
            {
                output.Append(process.StandardOutput.ReadToEnd()).Append(process.StandardError.ReadToEnd());
                process.WaitForExit();
            }
        return output.ToString();
    }

    [Fact]
    public void RequestsGoThroughTheProxyInSettingsWithItsCredentialsAndOnlyExactBypassEntriesGoDirect()
    {
        var proxy = new TcpListener(IPAddress.Loopback, 0); proxy.Start();
        var direct = new TcpListener(IPAddress.Loopback, 0); direct.Start();
        int proxyPort = ((IPEndPoint)proxy.LocalEndpoint).Port, directPort = ((IPEndPoint)direct.LocalEndpoint).Port;
        // The proxy gets four connections: pms.invalid/page and /other each arrive once bare
        // (answered 407) and once with credentials. The direct listener gets one, for the exact
        // bypass entry.
        var viaProxy = Serve(proxy, 4);
        var viaDirect = Serve(direct, 1);
        Run(proxyPort, directPort, "", "http://pms.invalid/page", "http://127.0.0.1:" + directPort + "/",
            "http://127.0.0.1:" + directPort + "/other");
        // Run has waited for every process to exit, and each head is recorded before its reply is
        // written, so all heads are in the lists before the listeners stop.
        proxy.Stop(); direct.Stop();

        Assert.StartsWith("GET http://pms.invalid/page HTTP/1.1", viaProxy[0]);
        // The retry carries base64 of "user:password", built from the proxyUser and proxyPassword
        // settings.
        Assert.Contains("Proxy-Authorization: Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes("alice:secret")), viaProxy[1]);
        // The bypassed URL reaches the direct listener in origin form, path only, not as a proxy
        // request.
        Assert.StartsWith("GET / HTTP/1.1", viaDirect[0]);
        // the bypass list holds "http://127.0.0.1:<port>/" only: another path on that host is not bypassed
        Assert.StartsWith("GET http://127.0.0.1:" + directPort + "/other HTTP/1.1", viaProxy[2]);
    }
}
