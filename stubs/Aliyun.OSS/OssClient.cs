// Stand-in for the Aliyun OSS SDK, which the NuGet registry here does not serve. It holds only
// the members that DownloadHelper calls, and it lists a bucket for real: an HTTP GET of OSS's
// ListObjects call to the endpoint, read from the XML ListBucketResult that comes back. Requests
// go unsigned, so the access keys are not used.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Xml.Linq;

namespace Aliyun.OSS
{
    public class OssClient
    {
        private static readonly HttpClient http = new HttpClient();
        private readonly Uri endpoint;

        public OssClient(string endpoint, string accessKeyId, string accessKeySecret)
        {
            this.endpoint = new Uri(endpoint.Contains("://") ? endpoint : "http://" + endpoint);
        }

        public ObjectListing ListObjects(ListObjectsRequest request)
        {
            string query = "?prefix=" + Uri.EscapeDataString(request.Prefix ?? "")
                + "&marker=" + Uri.EscapeDataString(request.Marker ?? "")
                + "&max-keys=" + request.MaxKeys;
            // An address or localhost takes the bucket in the path; a domain takes it as a subdomain.
            string url = endpoint.HostNameType != UriHostNameType.Dns || endpoint.IsLoopback
                ? endpoint.GetLeftPart(UriPartial.Authority) + "/" + request.BucketName + "/" + query
                : endpoint.Scheme + "://" + request.BucketName + "." + endpoint.Authority + "/" + query;
            XDocument result = XDocument.Parse(http.GetStringAsync(url).GetAwaiter().GetResult());
            var listing = new ObjectListing
            {
                IsTruncated = result.Root.Elements().Any(e => e.Name.LocalName == "IsTruncated" && e.Value == "true"),
                NextMarker = result.Root.Elements().FirstOrDefault(e => e.Name.LocalName == "NextMarker")?.Value
            };
            foreach (XElement contents in result.Root.Elements().Where(e => e.Name.LocalName == "Contents"))
            {
                listing.ObjectSummaries.Add(new OssObjectSummary
                {
                    Key = contents.Elements().First(e => e.Name.LocalName == "Key").Value
                });
            }
            return listing;
        }
    }

    public class ListObjectsRequest
    {
        public ListObjectsRequest(string bucketName)
        {
            BucketName = bucketName;
        }

        public string BucketName { get; }
        public string Prefix { get; set; }
        public string Marker { get; set; }
        public int MaxKeys { get; set; } = 100;
    }

    public class ObjectListing
    {
        public List<OssObjectSummary> ObjectSummaries { get; } = new List<OssObjectSummary>();
        public bool IsTruncated { get; set; }
        public string NextMarker { get; set; }
    }

    public class OssObjectSummary
    {
        public string Key { get; set; }
    }
}
