// Stand-in for the collector web API: HttpListener on http://localhost:13111/api/v1/collector that checks the HMAC header.
using System;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Ralrevio.Collector.XchangeObjects;
using Ralrevio.Collector.XchangeObjects.Types;

namespace CollectorServer
{
    /// <summary>
    /// Usage: CollectorServer.exe appId passPhrase file [--stdin]
    /// Accepts POSTs signed "hmac appId:signature:nonce:timestamp" with the given id and pass phrase,
    /// appends one JSON line per accepted request to the file and answers a CollectorResponseData.
    /// Stops on Ctrl+C or SIGTERM; with --stdin also on Enter or when its standard input closes.
    /// </summary>
    internal static class Program
    {
        const string Prefix = "http://localhost:13111/api/v1/collector/";

        static int Main(string[] args)
        {
            if (args.Length < 3)
            {
                Console.Error.WriteLine("usage: CollectorServer.exe appId passPhrase file [--stdin]");
                return 2;
            }
            string appId = args[0], passPhrase = args[1], file = Path.GetFullPath(args[2]);
            var listener = new HttpListener();
            listener.Prefixes.Add(Prefix);
            listener.Start();
            if (Array.IndexOf(args, "--stdin") >= 0)
                new Thread(() => { Console.In.ReadLine(); listener.Stop(); }) { IsBackground = true }.Start();
            Console.WriteLine("Collector stand-in listening on {0}, keeping requests in {1}", Prefix.TrimEnd('/'), file);
            Console.Out.Flush();
            while (listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = listener.GetContext(); }
                catch (Exception) { break; }
                try { Handle(ctx, appId, passPhrase, file); }
                catch (Exception ex) { Answer(ctx.Response, 500, "text/plain", ex.Message); }
            }
            Console.WriteLine("Collector stand-in stopped");
            return 0;
        }

        static void Handle(HttpListenerContext ctx, string appId, string passPhrase, string file)
        {
            HttpListenerRequest req = ctx.Request;
            if (req.HttpMethod != "POST")
            {
                Answer(ctx.Response, 405, "text/plain", "Only POST is accepted");
                return;
            }
            string body;
            using (var reader = new StreamReader(req.InputStream, Encoding.UTF8))
                body = reader.ReadToEnd();

            string error = CheckAuthorization(req.Headers["Authorization"], appId, passPhrase, req.HttpMethod, req.Url.AbsoluteUri, body);
            if (error != null)
            {
                Console.WriteLine("refused: {0}", error);
                Answer(ctx.Response, 401, "text/plain", error);
                return;
            }

            var line = new JObject
            {
                ["received"] = DateTime.UtcNow.ToString("o"),
                ["userAgent"] = req.UserAgent,
                ["body"] = JToken.Parse(body)
            };
            lock (typeof(Program))
                File.AppendAllText(file, line.ToString(Formatting.None) + Environment.NewLine);
            Console.WriteLine("accepted {0} bytes", body.Length);
            var response = new CollectorResponseData { Result = eResultType.OK, Message = "Received" };
            Answer(ctx.Response, 200, "application/json", JsonConvert.SerializeObject(response));
        }

        /// <summary>Null when the header is signed by appId's pass phrase over this request; else the reason.</summary>
        static string CheckAuthorization(string header, string appId, string passPhrase, string method, string url, string body)
        {
            if (string.IsNullOrEmpty(header))
                return "Missing Authorization header";
            string[] schemeAndValue = header.Split(new[] { ' ' }, 2);
            if (schemeAndValue.Length != 2 || !schemeAndValue[0].Equals("hmac", StringComparison.OrdinalIgnoreCase))
                return "Authorization scheme must be hmac";
            string[] parts = schemeAndValue[1].Split(':');
            if (parts.Length != 4)
                return "Authorization must be appId:signature:nonce:timestamp";
            if (parts[0] != appId)
                return "Unknown application id";
            string expected = Sign(passPhrase, parts[0] + method + url + parts[3] + parts[2] + Hash(body));
            if (expected != parts[1])
                return "Invalid signature";
            return null;
        }

        static string Hash(string body)
        {
            using (var sha = SHA256.Create())
                return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(body)));
        }

        static string Sign(string key, string data)
        {
            using (var hmac = new HMACSHA256(Encoding.UTF8.GetBytes(key)))
                return Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(data)));
        }

        static void Answer(HttpListenerResponse response, int status, string contentType, string text)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(text);
            response.StatusCode = status;
            response.ContentType = contentType + "; charset=utf-8";
            response.ContentLength64 = bytes.Length;
            response.OutputStream.Write(bytes, 0, bytes.Length);
            response.OutputStream.Close();
        }
    }
}
