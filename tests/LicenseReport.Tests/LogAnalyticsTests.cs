/*
 * Runs LogAnalytics.PostData and PostDataAsync against a local LogAnalytics.exe that is started
 * under mono for each test, and reads that process's standard output to learn what arrived. The
 * process prints "<Log-Type> <body>" only when a request's SharedKey signature matches the
 * workspace key, so a received line shows that both signing and delivery worked. Dispose clears
 * LOGANALYTICS_URL and kills the process.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using LicenseReport;
using Xunit;

public class LogAnalyticsTests : IDisposable
{
    private const string WorkspaceId = "workspace";
    private const string WorkspaceKey = "c2VjcmV0LXdvcmtzcGFjZS1rZXk=";
    private readonly Process standIn;

    public LogAnalyticsTests()
    {
        // Port 0 makes the OS pick a free loopback port, which is then released so the child
        // process can bind it.
        var port = new TcpListener(IPAddress.Loopback, 0);
        port.Start();
        string url = "http://127.0.0.1:" + ((IPEndPoint)port.LocalEndpoint).Port;
        port.Stop();

        string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LogAnalytics.exe");
        standIn = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" " + url + "/ " + WorkspaceId + " " + WorkspaceKey)
        {
            UseShellExecute = false,
            RedirectStandardOutput = true,
        });
        // Blocks until the listener has started, so the posts don't race its startup.
        Assert.StartsWith("Listening", standIn.StandardOutput.ReadLine());
        Environment.SetEnvironmentVariable("LOGANALYTICS_URL", url);
    }

    public void Dispose()
    {
        Environment.SetEnvironmentVariable("LOGANALYTICS_URL", null);
        standIn.Kill();
    }

    private string Received()
    {
        // The 10-second wait makes a missing line fail the test instead of hanging it.
        Task<string> line = standIn.StandardOutput.ReadLineAsync();
        Assert.True(line.Wait(10000), "the stand-in received nothing");
        return line.Result;
    }

    [Fact]
    public void PostedRecordsArriveWithTheirLogType()
    {
        // Only "Name" comes back as Log-Type, so the dotted prefix is dropped. "größe" makes the
        // UTF-8 byte count differ from the character count, and the listener's signature depends
        // on that count.
        LogAnalytics.PostData("Prefix.Name", "{\"Text\":\"größe\"}", "", WorkspaceId, WorkspaceKey);
        Assert.Equal("Name {\"Text\":\"größe\"}", Received());

        LogAnalytics.PostDataAsync("Async", "{\"Text\":\"later\"}", "", WorkspaceId, WorkspaceKey);
        Assert.Equal("Async {\"Text\":\"later\"}", Received());
    }

    [Fact]
    public void WrongKeyIsRefusedAndReported()
    {
        var output = new StringWriter();
        TextWriter console = Console.Out;
        Console.SetOut(output);
        try
        {
            // A different key breaks the signature, so the listener answers 403, and PostData is
            // expected to report this on Console rather than throw.
            LogAnalytics.PostData("Name", "{}", "", WorkspaceId, "d3Jvbmcta2V5");
        }
        finally
        {
            Console.SetOut(console);
        }
        Assert.Contains("LogAnalytics: Cannot send data", output.ToString());
        Assert.Contains("403", output.ToString());
    }
}
