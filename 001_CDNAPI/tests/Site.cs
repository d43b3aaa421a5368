/*
 * Test helpers shared by every test class: they send requests to the served site with an optional
 * Host header, rewrite the management server's sites file, and build the paths where the site
 * keeps per-domain configs and cache folders. Locations come from environment variables read once
 * on first use. All tests share one site folder and one sites file, so test parallelization is
 * turned off to keep one test's files from changing another's result.
 */
using System;
using System.IO;
using System.Net;
using System.Text;
using System.Xml;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CDNAPI.Tests
{
    /// <summary>The site that the test command serves, and the management server's data file.</summary>
    static class Site
    {
        public static readonly string Url = Environment.GetEnvironmentVariable("CDN_SITE_URL");
        public static readonly string Dir = Environment.GetEnvironmentVariable("CDN_SITE_DIR");
        public static readonly string FtpDir = Environment.GetEnvironmentVariable("CDN_FTP_DIR");
        /// <summary>
        /// The header line written first into the sites file; each row must give its fields in this
        /// order.
        /// </summary>
        const string Columns = "wsID\twsCenterServer\twsServer\twsDomainSys\twsDomain\twsDomain1\twsDomain2\twsDomain3\twsDomainMobile\twsDomainMobile2\twsUpDate";

        public static HttpWebResponse Get(string pathAndQuery, string host = null)
        {
            var request = (HttpWebRequest)WebRequest.Create(Url + pathAndQuery);
            if (host != null)
                request.Host = host;
            try
            {
                // Error statuses such as 404 hand back their response instead of throwing, so
                // tests can read body and status; a failure with no response still throws.
                return (HttpWebResponse)request.GetResponse();
            }
            catch (WebException e) when (e.Response != null)
            {
                return (HttpWebResponse)e.Response;
            }
        }

        public static string Text(string pathAndQuery, string host = null)
        {
            HttpStatusCode status;
            return Text(pathAndQuery, out status, host);
        }

        public static string Text(string pathAndQuery, out HttpStatusCode status, string host = null)
        {
            // The response is disposed once the body has been read as UTF-8.
            using (var response = Get(pathAndQuery, host))
            using (var reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
            {
                status = response.StatusCode;
                return reader.ReadToEnd();
            }
        }

        /// <summary>Gives the management server these sites: tab-separated rows in the order of Columns.</summary>
        public static void SetSites(params string[] rows)
        {
            // Each row ends in a newline; with no rows only the header is written.
            File.WriteAllText(Environment.GetEnvironmentVariable("CDN_SITES_FILE"),
                Columns + "\n" + string.Join("", Array.ConvertAll(rows, row => row + "\n")));
        }

        public static string Changed(TimeSpan ago)
        {
            // Local time minus the offset, in the format written to the wsUpDate column.
            return (DateTime.Now - ago).ToString("yyyy-MM-dd HH:mm:ss");
        }

        public static string Path(string relative)
        {
            return System.IO.Path.Combine(Dir, relative);
        }

        public static string ConfigFile(string domain)
        {
            // Config files use the lowercase hex hash of the domain, while CacheFolder keeps it
            // uppercase.
            return Path("system/" + Md5(domain).ToLower() + ".xml");
        }

        public static XmlDocument Config(string domain)
        {
            var config = new XmlDocument();
            config.Load(ConfigFile(domain));
            return config;
        }

        public static string CacheFolder(string domain)
        {
            return Path("cache/" + Md5(domain));
        }

        static string Md5(string text)
        {
            // BitConverter gives uppercase byte pairs split by dashes; removing them leaves 32 hex
            // characters for the 16-byte hash.
            using (var md5 = System.Security.Cryptography.MD5.Create())
                return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "");
        }
    }
}
