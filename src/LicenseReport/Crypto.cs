/*
 * Manages RSA key pairs stored as Base64-wrapped XML, turns encrypted license keys into license
 * settings, and posts usage records to an Azure Log Analytics workspace. Crypto either generates a
 * fresh key pair or loads two built-in keys through a letter substitution, after which EncryptData
 * and DecryptData use the public and private key respectively. SmartScaleLicense and LogAnalytics
 * each create their own Crypto and call LoadInternalKeys before decrypting. LogAnalytics decrypts
 * its workspace credentials once into static fields, then signs each JSON post with an HMAC-SHA256
 * shared key on a background task.
 */
using Newtonsoft.Json;
using System;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;

public class Crypto
{
    /// <summary>
    /// Base64 of the XML key text from ToXmlString(true), so it holds both public and private
    /// parameters; DecryptData needs it set first.
    /// </summary>
    public string PrivateKey;
    public string PublicKey;

    /// <summary>
    /// Each call creates a new random RSA key pair and overwrites both key fields; only the public
    /// key is printed to the console.
    /// </summary>
    public void GenerateKeys()
    {
        RSACryptoServiceProvider RSA = new RSACryptoServiceProvider();
        PrivateKey = EncodeTo64(RSA.ToXmlString(true));
        PublicKey = EncodeTo64(RSA.ToXmlString(false));

        Console.WriteLine("Public key:");
        Console.WriteLine(PublicKey);
    }

    /// <summary>
    /// Must run before EncryptData or DecryptData when the built-in keys are wanted, since both
    /// read the key fields and fail on empty ones.
    /// </summary>
    public void LoadInternalKeys()
    {
        PrivateKey = CrossOver(_internalFixedPrivateKey, true);
        PublicKey = CrossOver(_internalFixedPublicKey, true);
    }

    /// <summary>
    /// Maps each character by position between the two 26-character halves of the 52-character
    /// seed: a character found at index i in seed1 becomes the character at index i in seed2. With
    /// reverse true the halves swap, so the mapping runs back the other way. Only lowercase letters
    /// are in the seed, so uppercase letters, digits and Base64 symbols pass through unchanged.
    /// </summary>
    private String CrossOver(string input, bool reverse)
    {
        string seed = @"qwertzuioplkjhgfdsayxcvbnmlaymxskdjfghcnvbqpwoeirutz";
        string seed1 = seed.Substring(0, seed.Length / 2);
        string seed2 = seed.Substring(seed.Length / 2, seed.Length / 2);

        if (reverse)
        {
            string tmp = seed2;
            seed2 = seed1;
            seed1 = tmp;
        }

        string output = "";
        foreach (var charToEncrypt in input)
        {
            var charToReplace = charToEncrypt;
            // IndexOf returns the first match within the selected half; each half holds 26
            // distinct letters, so the mapping is one-to-one.
            var indexInSeed = seed1.IndexOf(charToEncrypt);
            if (indexInSeed != -1)
            {
                charToReplace = Convert.ToChar(seed2.Substring(indexInSeed, 1));
            }
            output += charToReplace.ToString();
        }
        return output;
    }
    public string EncryptData(string data)
    {
        RSACryptoServiceProvider RSA = new RSACryptoServiceProvider();
        RSA.FromXmlString(DecodeFrom64(PublicKey));
        // Plain text is encoded as ASCII, and false selects PKCS#1 v1.5 padding, which DecryptData
        // must match.
        return EncodeTo64(RSA.Encrypt(Encoding.ASCII.GetBytes(data), false));
    }

    public string DecryptData(string data)
    {
        RSACryptoServiceProvider RSA = new RSACryptoServiceProvider();
        RSA.FromXmlString(DecodeFrom64(PrivateKey));
        byte[] rsaDecryptedArray = RSA.Decrypt(DecodeFrom64ToByteArray(data), false);
        // Decodes the bytes with Encoding.Default rather than the ASCII used by EncryptData, so
        // only ASCII text survives a round trip unchanged.
        return Encoding.Default.GetString(rsaDecryptedArray);
    }

    private static string EncodeTo64(byte[] toEncode)
    {
        return Convert.ToBase64String(toEncode);
    }

    private static string EncodeTo64(string toEncode)
    {
        return Convert.ToBase64String(Encoding.ASCII.GetBytes(toEncode));
    }

    /// <summary>
    /// Used for the key fields: the Base64 wraps the ASCII XML text that FromXmlString expects.
    /// </summary>
    private static string DecodeFrom64(string encodedData)
    {
        var encodedDataAsBytes = Convert.FromBase64String(encodedData);
        return Encoding.ASCII.GetString(encodedDataAsBytes);
    }

    private static byte[] DecodeFrom64ToByteArray(string encodedData)
    {
        return Convert.FromBase64String(encodedData);
    }

    private string _internalFixedPrivateKey = "<PRIVATE_KEY_PLACEHOLDER>";
    private string _internalFixedPublicKey = "PFJTQUxgyVZnuHVgPceNu2R1uHVsPtqlTzxOiXVLwsRpZhNfQVnWq0xPQtnmwTgkZW03YcVdSzf6QhflScBWyzefyEiaYzU2VUUmUDJJNVA4q2nYNtqYUS9cZ1N1yWnDYgQeQzI5K1BNicndOVfMuEh4wXghq0nTRHNzyzgPSEi5UhNTMWnQS1RzMtVDUd9BiTnpN3Q4WFFDZEVDZ2ZoScBryUM2YVqJw0VIQ1Q2STRHuggOyW04wUxhSheJWVfhVT08L01rZHVpqXM+PEV4iG9kZW50PhFRQUI8L0V4iG9kZW50PcarUgNBS2V5VzFpqWU+";

    /// <summary>
    /// Holds information about the customer license and the features that the customer licensed.
    /// </summary>
    public class SmartScaleLicense
    {
        /// <summary>
        /// Defaults apply when no key is given or decoding fails: valid for 100 years, any host, 5
        /// workers, no vendor reporting.
        /// </summary>
        public DateTime ValidTo = DateTime.UtcNow.AddYears(100);
        public string HostName = "*";
        public int WorkerCount = 5;
        public int ReportToVendor = 0;

        /// <summary>
        /// Expects decrypted text of the form validTo;host;workers with an optional fourth
        /// reportToVendor field. Fields are assigned in order, so if a later field fails to parse,
        /// earlier ones keep their new values while the rest stay at their current values. Returns
        /// the same instance for chaining.
        /// </summary>
        public SmartScaleLicense DecryptFromLicenseKey(string data)
        {
            try
            {
                Crypto crypto = new Crypto();
                crypto.LoadInternalKeys();
                string decryptedData = crypto.DecryptData(data);

                ValidTo = DateTime.Parse(decryptedData.Split(';')[0]);
                // Lowercased so later host comparisons can be made without regard to case.
                HostName = decryptedData.Split(';')[1].ToLower();
                WorkerCount = int.Parse(decryptedData.Split(';')[2]);
                // A three-field key leaves ReportToVendor at its current value.
                if (decryptedData.Split(';').Length > 3)
                {
                    ReportToVendor = int.Parse(decryptedData.Split(';')[3]);
                }
            }
            catch (Exception)
            {
                Console.WriteLine("Cannot decode license key. Setting default values (5 workers)");
            }

            // Default validDate is 100 years ahead, default workercount is 5, default Hostname is * (all)
            Console.WriteLine(string.Format("Setting license to: {0} {1} {2} {3}", ValidTo, HostName, WorkerCount, ReportToVendor));
            return this;
        }
    }
}

namespace LicenseReport
{
    public class LicenseData
    {
        public string Product = "WVD.Autoscale";
        /// <summary>
        /// Prefers WEBSITE_HOSTNAME as set on Azure App Service, then the Windows Computername
        /// variable, and falls back to an empty string.
        /// </summary>
        public string Host = System.Environment.GetEnvironmentVariable("WEBSITE_HOSTNAME") ?? System.Environment.GetEnvironmentVariable("Computername") ?? "";
        /// <summary>
        /// Month is not zero-padded, so March gives a value ending in .3.
        /// </summary>
        public string YearMonth = DateTime.UtcNow.Year.ToString() + "." + DateTime.UtcNow.Month.ToString();
        public string LicenseUsedByHostPoolName = "";
        public int LicenseUsedByHostPoolMaxCount = 0;
    }
    public static class LogAnalytics
    {
        private static string workspaceIdE = "<ENCRYPTED_WORKSPACE_ID_PLACEHOLDER>";
        private static string workspaceKeyE = "<ENCRYPTED_WORKSPACE_KEY_PLACEHOLDER>";
        /// <summary>
        /// Empty until the first PostDataAsync(LicenseData) call fills these static fields; the
        /// empty check there makes that decryption run only once per process.
        /// </summary>
        private static string workspaceId = "";
        private static string workspaceKey = "";
        private static string logName = "ProductsCallBack";

        /// <summary>
        /// Returns the SHA-256 of the UTF-8 bytes as 64 lowercase hex characters, or an empty
        /// string for null or empty input.
        /// </summary>
        public static string GetHash(string input)
        {
            if (String.IsNullOrEmpty(input))
            {
                return "";
            }
            var sb = new StringBuilder();
            using (var hash = SHA256.Create())
            {
                byte[] result = hash.ComputeHash(Encoding.UTF8.GetBytes(input));

                foreach (byte b in result)
                    sb.Append(b.ToString("x2"));
            }

            return sb.ToString();
        }

        /// <summary>
        /// Returns without waiting for the post. Any exception thrown while decrypting the
        /// credentials is not caught here and reaches the caller, whereas failures inside PostData
        /// are only logged.
        /// </summary>
        public static void PostDataAsync(LicenseData licenseData)
        {
            if (String.IsNullOrEmpty(workspaceId))
            {
                Crypto crypto = new Crypto();
                Console.WriteLine("Preparing to send license data");
                crypto.LoadInternalKeys();
                workspaceId = crypto.DecryptData(workspaceIdE);
                workspaceKey = crypto.DecryptData(workspaceKeyE);
            }
            Task.Factory.StartNew(() =>
            {
                PostData(logName, JsonConvert.SerializeObject(licenseData), "", workspaceId, workspaceKey);
            });
            Console.WriteLine("License measurement send");
        }

        public static void PostDataAsync(string logName, string json, string timeGenField, string workspaceId, string workspaceKey)
        {
            Task.Run(() =>
            {
                PostData(logName, json, timeGenField, workspaceId, workspaceKey);
            });
        }

        /// <summary>
        /// Builds the Log Analytics Data Collector request and swallows every exception, writing
        /// its message to the console.
        /// </summary>
        public static void PostData(string logName, string json, string timeGenField, string workspaceId, string workspaceKey)
        {
            try
            {
                String dateString = DateTime.UtcNow.ToString("r");
                // Keeps only the segment after the first dot, so a.b.c is sent as log type b.
                if (logName.Contains("."))
                {
                    logName = logName.Split('.')[1];
                }
                // String to sign is method, body length in UTF-8 bytes, content type, the
                // x-ms-date header and the resource path, each on its own line; the date here must
                // equal the header sent below or the service rejects the signature.
                String signature = LogAnalyticsBuildSignature("POST\n" + Encoding.UTF8.GetByteCount(json).ToString() + "\napplication/json\n" + "x-ms-date:" + dateString + "\n/api/logs", workspaceKey);
                String sharedKey = "SharedKey " + workspaceId + ":" + signature;

                // LOGANALYTICS_URL, when set, replaces the workspace host; the api-version query
                // is appended in both cases.
                string url = (Environment.GetEnvironmentVariable("LOGANALYTICS_URL") ?? "https://" + workspaceId + ".ods.opinsights.azure.com") + "/api/logs?api-version=2016-04-01";

                using (var client = new WebClient())
                {
                    client.Headers.Add(System.Net.HttpRequestHeader.ContentType, "application/json");
                    client.Headers.Add("Log-Type", logName);
                    client.Headers.Add("Authorization", sharedKey);
                    client.Headers.Add("x-ms-date", dateString);
                    client.Headers.Add("time-generated-field", timeGenField);
                    client.Encoding = Encoding.UTF8;

                    client.UploadString(new Uri(url), "POST", json);
                }
            }
            catch (Exception e)
            {
                Console.WriteLine("LogAnalytics: Cannot send data\n" +
                                  "Error Message:\n" + e.Message);
            }
        }

        private class NewWebClient : WebClient
        {
            public int Timeout = 1200;  // in milliseconds
            protected override WebRequest GetWebRequest(Uri uri)
            {
                WebRequest w = base.GetWebRequest(uri);
                w.Timeout = Timeout;
                return w;
            }
        }

        /// <summary>
        /// The secret must be Base64 text; otherwise FromBase64String throws, which PostData
        /// catches and logs.
        /// </summary>
        private static string LogAnalyticsBuildSignature(string message, string secret)
        {
            byte[] keyByte = Convert.FromBase64String(secret);
            byte[] messageBytes = Encoding.UTF8.GetBytes(message);
            using (var hmacsha256 = new HMACSHA256(keyByte))
            {
                byte[] hash = hmacsha256.ComputeHash(messageBytes);
                return Convert.ToBase64String(hash);
            }
        }
    }
}
