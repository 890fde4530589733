// Stand-in for Azure Log Analytics' HTTP Data Collector API, which can't be reached here.
// Usage: LogAnalytics.exe <prefix, e.g. http://127.0.0.1:8080/> <workspaceId> <base64 workspaceKey>
// Each POST /api/logs whose SharedKey signature matches is answered 200 and printed as
// "<Log-Type> <body>" on one line; a wrong signature is answered 403.
using System;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Text;

public static class Program
{
    public static void Main(string[] args)
    {
        var listener = new HttpListener();
        listener.Prefixes.Add(args[0]);
        listener.Start();
        Console.WriteLine("Listening on " + args[0]);

        while (true)
        {
            HttpListenerContext context = listener.GetContext();
            HttpListenerRequest request = context.Request;
            int status = 404;
            if (request.HttpMethod == "POST" && request.Url.AbsolutePath == "/api/logs")
            {
                var body = new MemoryStream();
                request.InputStream.CopyTo(body);
                string toSign = "POST\n" + body.Length + "\n" + request.ContentType + "\nx-ms-date:" + request.Headers["x-ms-date"] + "\n/api/logs";
                string signature;
                using (var hmac = new HMACSHA256(Convert.FromBase64String(args[2])))
                {
                    signature = Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(toSign)));
                }
                status = request.Headers["Authorization"] == "SharedKey " + args[1] + ":" + signature ? 200 : 403;
                if (status == 200)
                {
                    Console.WriteLine(request.Headers["Log-Type"] + " " + Encoding.UTF8.GetString(body.ToArray()));
                }
            }
            context.Response.StatusCode = status;
            context.Response.Close();
        }
    }
}
