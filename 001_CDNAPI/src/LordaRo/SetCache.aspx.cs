/*
 * Clears cached data on request, then warms the current host again. With op "d", "s" lists domains
 * whose /cache/<hash> folder and config XML are deleted, "d" lists folders and "f" lists files,
 * each path checked by `SafePath`. Without it, only the requesting host's cache is cleared. In
 * both cases `getUploadDomain` then rebuilds the host's config file and issues a GET to its own
 * URL before "更新成功！" is written.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using CDNAPI;
using System.Text.RegularExpressions;
using System.IO;
using System.Web.Security;
using System.Net;

namespace LordaRo
{
    public class SetCache : System.Web.UI.Page
    {
        /// <summary>
        /// Appended before hashing; while empty, the cache folder hash depends on the domain alone.
        /// </summary>
        private string key = "";


        protected void Page_Load(object sender, EventArgs e)
        {
            // `Request[...]` looks in the query string, then the form, cookies and server
            // variables, so each value may come from any of these.
            string files = Request["s"];
            string dirs = Request["f"];
            string domainProject = Request["d"];
            string op = Request["op"];

            int status = 0;


            if (op == "d")
            {
                if (!string.IsNullOrEmpty(files))
                {
                    string[] fileArray = files.Split(',');
                    foreach (string item in fileArray)
                    {
                        // The folder name is the uppercase MD5 hex of the lowercased domain plus
                        // `key`, which differs from the lowercase hex that `API.md5` uses for
                        // config file names.
                        string strKey = "/cache/" + Md5(item.ToLower() + key);
                        if (System.IO.Directory.Exists(Server.MapPath(strKey)))
                        {
                            System.IO.Directory.Delete(Server.MapPath(strKey), true);
                        }
                        // Lowercased so it deletes the same file that `UpdateDomainDic` writes for
                        // this alias.
                        API.delUserConfigXml(item.ToLower());
                    }
                    // Each list that was given adds its own flag: 2 for domains, 4 for folders, 8
                    // for files; all three together give 14.
                    status += 2;
                }

                if (!string.IsNullOrEmpty(domainProject))
                {
                    string[] fileArray = domainProject.Split(',');
                    foreach (string item in fileArray)
                    {
                        string path = "";
                        // Entries rejected by `SafePath` are skipped without notice.
                        if (SafePath(item, out path))
                        {

                            if (Directory.Exists(Server.MapPath(path)))
                            {
                                Directory.Delete(Server.MapPath(path), true);
                            }
                        }
                    }
                    status += 4;
                }

                if (!string.IsNullOrEmpty(dirs))
                {
                    string[] data = dirs.Split(',');
                    foreach (string item in data)
                    {
                        string path = "";
                        if (SafePath(item, out path))
                        {

                            if (File.Exists(Server.MapPath(path)))
                            {
                                File.Delete(Server.MapPath(path));
                            }
                        }
                    }
                    status += 8;
                }
            }
            else
            {
                string domainHost = null;
                // Hosts under either shared suffix are reduced to their first label, so
                // "shop.d3.cdnhost.example" becomes "shop". Custom domains are used whole.
                if (Request.Url.Host.IndexOf("cdnhost.example") > -1 || Request.Url.Host.IndexOf("sitehost.example") > -1)
                {
                    domainHost = Regex.Match(Request.Url.Host, "^[^.]+").Value;
                }
                else
                {
                    domainHost = Request.Url.Host;
                }


                if (domainHost != null)
                {
                    API.delUserConfigXml(domainHost);
                    string path = "/cache/" + Md5(domainHost.ToLower() + key);
                    if (System.IO.Directory.Exists(Server.MapPath(path)))
                    {
                        System.IO.Directory.Delete(Server.MapPath(path), true);
                    }

                    status += 2;
                }
            }
            // Writes the host and scheme into a script that logs them to the browser console,
            // ahead of the final message.
            Response.Write("<script type=\"text/javascript\">console.log(\"" + Request.Url.Host + "----" + Request.Url.Scheme + "\")</script>");

            string host = null;
            if (Request.Url.Host.IndexOf("cdnhost.example") > -1 || Request.Url.Host.IndexOf("sitehost.example") > -1)
            {
                host = Regex.Match(Request.Url.Host, "^[^.]+").Value;
            }
            else
            {
                host = Request.Url.Host;
            }
            getUploadDomain(Request.Url.Scheme + "://" + host);


            Response.AddHeader("Cache-Control", "no-cache");
            Response.Write("更新成功！");
            Response.End();
        }
        
        private string Md5(string str)
        {
            // An empty input is replaced by a single space before hashing. The result is uppercase
            // hex.
            if (string.IsNullOrEmpty(str))
            {
                str = " ";
            }
            return FormsAuthentication.HashPasswordForStoringInConfigFile(str, "md5");
        }

        /// <summary>
        /// Normalises then checks a relative path. It removes "..", turns backslashes into slashes,
        /// collapses repeated slashes and adds a leading "/". "cache\a\..\b.txt" becomes
        /// "/cache/a/b.txt" and passes. The first segment must be one word character plus "file",
        /// or cache, iFile, mFile or uFile. The rest must be folders ending in "/" or a name with
        /// an extension, so "/cache/a" fails.
        /// </summary>
        private bool SafePath(string strSource, out string strTarget)
        {
            strTarget = strSource.Replace("..", "");
            strTarget = strTarget.Replace("\\", "/");
            strTarget = Regex.Replace(strTarget, "/{2,}", "/");

            if (!strTarget.StartsWith("/"))
            {
                strTarget = "/" + strTarget;
            }
            if (Regex.IsMatch(strTarget, @"^/(\w{1}file|cache|iFile|mFile|uFile)/((\w+/)+|((\w+/)*\w+\.\w+))\z"))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// 抓取页面
        /// </summary>
        /// <param name="Url">url地址</param>
        protected static void getUploadDomain(string Url)
        {
            // Strips the scheme and loads or builds the host's config file, which ends the
            // response with a 404 for an unknown host. It then requests the URL with a 60-second
            // timeout and up to five retries, stopping at the first success. The response body is
            // discarded.
            if (string.IsNullOrEmpty(Url))
                return ;
            API.getUserConfigXml(Url.Substring(Url.IndexOf("://") + 3));//服务器地址
            bool bResult = false;
            HttpWebResponse response = null;

            HttpWebRequest request = (HttpWebRequest)System.Net.WebRequest.Create(Url);
            request.Method = "get";
            request.Timeout = 60000;
            request.ContentType = "application/x-www-form-urlencoded";
            request.Credentials = System.Net.CredentialCache.DefaultCredentials;
            try
            {
                response = (HttpWebResponse)request.GetResponse();
                bResult = true;
            }
            catch (Exception)
            {
                for (int i = 0; i < 5; i++)
                {
                    try
                    {
                        response = (HttpWebResponse)request.GetResponse();
                        bResult = true;
                    }
                    catch (Exception)
                    {

                    }

                    if (bResult)
                    {
                        break;
                    }


                }
            }
            // `response` stays null when every attempt failed, so only a successful response is
            // closed.
            if (response != null)
                response.Close();
        }


    }
}
