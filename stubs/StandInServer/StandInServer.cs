// Stand-in for the OSS service and the two download hosts, which cannot be reached from here:
// one small HTTP server on 127.0.0.1 that serves a folder. A GET with a prefix in its query is
// OSS's ListObjects on the bucket named by the path's first segment, the folder of that name:
// the keys of its files that start with prefix, sorted, after marker, at most max-keys, as an
// XML ListBucketResult, with the last key as NextMarker when more remain. Any other GET returns
// the file at the path, or 404 when it is missing.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading.Tasks;
using System.Xml.Linq;

namespace StandInServer
{
    public static class Server
    {
        // Usage: StandInServer <folder> <port>
        static void Main(string[] args)
        {
            Start(args[0], int.Parse(args[1]));
            Console.WriteLine("Serving {0} on http://127.0.0.1:{1}/", args[0], args[1]);
            Task.Delay(-1).Wait();
        }

        public static HttpListener Start(string folder, int port)
        {
            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Task.Run(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = listener.GetContext(); }
                    catch (HttpListenerException) { return; }
                    Answer(folder, context);
                }
            });
            return listener;
        }

        static void Answer(string folder, HttpListenerContext context)
        {
            string path = Path.Combine(folder, Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart('/'));
            string prefix = context.Request.QueryString["prefix"];
            byte[] body = null;
            if (prefix != null && Directory.Exists(path))
            {
                string marker = context.Request.QueryString["marker"] ?? "";
                int maxKeys = int.TryParse(context.Request.QueryString["max-keys"], out int m) ? m : 100;
                var keys = Directory.GetFiles(path, "*", SearchOption.AllDirectories)
                    .Select(f => Path.GetRelativePath(path, f).Replace('\\', '/'))
                    .Where(k => k.StartsWith(prefix, StringComparison.Ordinal) && string.CompareOrdinal(k, marker) > 0)
                    .OrderBy(k => k, StringComparer.Ordinal)
                    .ToList();
                var result = new XElement("ListBucketResult",
                    new XElement("Prefix", prefix),
                    new XElement("Marker", marker),
                    new XElement("MaxKeys", maxKeys),
                    new XElement("IsTruncated", keys.Count > maxKeys ? "true" : "false"),
                    keys.Count > maxKeys ? new XElement("NextMarker", keys[maxKeys - 1]) : null,
                    keys.Take(maxKeys).Select(k => new XElement("Contents", new XElement("Key", k))));
                body = Encoding.UTF8.GetBytes(new XDocument(result).ToString());
                context.Response.ContentType = "application/xml";
            }
            else if (prefix == null && File.Exists(path))
            {
                body = File.ReadAllBytes(path);
                context.Response.ContentType = "application/octet-stream";
            }
            else
            {
                context.Response.StatusCode = 404;
            }
            if (body != null)
            {
                context.Response.OutputStream.Write(body, 0, body.Length);
            }
            context.Response.Close();
        }
    }
}
