// Runs the library's jobs once on each text given.
// Usage: LicenseReport.Example.exe <log folder> <text>...
// With LOGANALYTICS_URL set, each text is also posted to Log Analytics under the workspace
// that LOGANALYTICS_WORKSPACE_ID and LOGANALYTICS_WORKSPACE_KEY name.
using System;
using System.Linq;
using System.Threading;
using LicenseReport;
using Newtonsoft.Json;

public static class Program
{
    public static void Main(string[] args)
    {
        var log = new LogWriter("example.log") { FilePath = args[0], Verbose = true };
        var crypto = new Crypto();
        crypto.GenerateKeys();
        bool post = Environment.GetEnvironmentVariable("LOGANALYTICS_URL") != null;

        foreach (string text in args.Skip(1))
        {
            log.Info(text);
            string cipher = crypto.EncryptData(text);
            Console.WriteLine("RSA: " + cipher + " -> " + crypto.DecryptData(cipher));
            new Crypto.SmartScaleLicense().DecryptFromLicenseKey(text);
            Console.WriteLine("SHA-256: " + LogAnalytics.GetHash(text));
            if (post)
            {
                LogAnalytics.PostDataAsync("Example.Text", JsonConvert.SerializeObject(new { Text = text }), "",
                    Environment.GetEnvironmentVariable("LOGANALYTICS_WORKSPACE_ID"),
                    Environment.GetEnvironmentVariable("LOGANALYTICS_WORKSPACE_KEY"));
            }
        }

        if (post)
        {
            // PostDataAsync hands back no task to wait on: give its posts time to finish.
            Thread.Sleep(3000);
        }
    }
}
