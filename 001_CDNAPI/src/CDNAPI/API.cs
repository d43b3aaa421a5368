/*
 * Resolves host names to system domains for a site host. `RunAPI` splits an "action:parameter"
 * string and sends the lookup actions to `getDomain`. `getDomain` reads a per-domain XML file from
 * the /system directory. Each file is named by the lowercase MD5 hex of the domain.
 * `getUserConfigXml` builds a file on first use from one tab-separated record fetched from the
 * remote list endpoint and parsed by `Text2DataTable`; otherwise it loads the file from disk.
 * `UpdateDomainDic` rewrites the files for every name in the rows changed during the last 30
 * minutes. `UpdateDomainDic2` deletes the whole directory so files are rebuilt on demand. All path
 * mapping goes through `HttpContext.Current`, so these methods need a live request.
 */
using System;
using System.Text;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using System.Data.SqlClient;
using System.Data;
using System.IO;
using System.Web;
using System.Xml;
using System.Xml.XPath;
using System.Net;


namespace CDNAPI
{
    /// <summary>
    /// 网站API模块
    /// </summary>
    public class API
    {
        /// <summary>
        /// 执行API
        /// </summary>
        /// <param name="str">GetSysDomain:Host</param>
        /// <returns></returns>
        public static string RunAPI(string str)
        {
            // Stays empty for unknown actions, so an unrecognised command returns "" rather than
            // an error.
            string strResult = "";

            // Splits at the first colon only: "getsysdomain:a:b" gives action "getsysdomain" and
            // parameter "a:b". The parameter keeps its case.
            int index = str.IndexOf(":");

            string strAction;
            string strParameter;
            if (index > -1)
            {
                strAction = str.Substring(0, index).ToLower();
                strParameter = str.Substring(index + 1);
            }
            else
            {
                // Without a colon the whole string is the action and is not lowercased, so
                // "ApiTest" matches no case while "ApiTest:" does.
                strAction = str;
                strParameter = "";
            }

            switch (strAction)
            {
                case "apitest":
                    strResult = "Welcome to API! API Test is OK.";
                    break;
                case "getsysdomain":
                    strResult = getSysDomain(strParameter);
                    break;
                case "getsysmanage":
                    strResult = getSysManage(strParameter);
                    break;
                case "getdomaintag":
                    strResult = getDomainTag(strParameter);
                    break;
            }

            return strResult;
        }

        #region 管理API 主域名API 标签
        /// <summary>
        /// 取系统管理域名
        /// </summary>
        /// <param name="parm">传统域名</param>
        /// <returns>系统域名</returns>
        private static string getSysManage(string parm)
        {
            // The "m" suffix gives the management host, for example "abc.m3.cdnhost.example" when
            // `wsDomainSys` is "abc" and `wsCenterServer` is 3.
            return getDomain("m", parm);
        }


        /// <summary>
        /// 取系统域名
        /// </summary>
        /// <param name="parm">传统域名</param>
        /// <returns>系统域名</returns>
        private static string getSysDomain(string parm)
        {
            return getDomain("d", parm);
        }

        private static string getDomainTag(string parm)
        {
            // A null suffix makes `getDomain` return the bare `wsDomainSys` value with no host
            // part.
            return getDomain(null, parm);
        }


        /// <summary>
        /// 取域名
        /// </summary>
        /// <param name="suffix">域名后缀</param>
        /// <param name="parm">传统域名</param>
        /// <returns>域名</returns>
        private static string getDomain(string suffix, string parm)
        {
            string domain = parm;
            string wsCenterServer;
            // Reduces an already-expanded system host to its first label, so
            // "shop.d12.cdnhost.example" becomes "shop". The middle label must be any run of d, m
            // or s followed by digits. Any other host is looked up whole.
            Match mch = Regex.Match(parm, @"^(\w+)\.[dms]*\d+\.cdnhost\.example$");
            if (mch.Success)
            {
                domain = mch.Groups[1].Value;
            }

            // For a domain the list endpoint does not know, this call writes a 404 page and ends
            // the response, so the lines below only run for known domains.
            XmlDocument xmlDoc = API.getUserConfigXml(domain);
            // If the stored file lacks either element, `SelectSingleNode` returns null and reading
            // `InnerText` throws. An empty file, left when the lookup failed, fails here.
            wsCenterServer = xmlDoc.SelectSingleNode("root/wsCenterServer").InnerText;
            domain = xmlDoc.SelectSingleNode("root/wsDomainSys").InnerText;

            // With suffix "d", `wsDomainSys` "abc" and `wsCenterServer` "3", the result is
            // "abc.d3.cdnhost.example". That string matches the pattern above, so passing it back
            // in resolves to "abc" again.
            if (suffix == null)
                return domain;
            else
                return domain + "." + suffix + wsCenterServer + ".cdnhost.example";

            
        }
        #endregion



        #region 用户配置文件管理
        /// <summary>
        /// 用户配置文件虚拟路径
        /// </summary>
        /// <param name="domain"></param>
        /// <returns></returns>
        public static string getUserConfigXmlVirtualPath(string domain)
        {
            // The file name is the lowercase MD5 hex of the exact domain string. "Shop" and "shop"
            // therefore map to different files, and callers must lowercase to hit the files
            // `UpdateDomainDic` writes.
            return "/" + systemDirName + "/" + md5(domain) + ".xml";
        }

        /// <summary>
        /// 用户配置文件磁盘路径
        /// </summary>
        /// <param name="domain"></param>
        /// <returns></returns>
        public static string getUserConfigXmlDiskPath(string domain)
        {
            // Same relative path as the virtual path, mapped to a physical path through the
            // current request.
            return HttpContext.Current.Server.MapPath("/" + systemDirName + "/" + md5(domain) + ".xml");
        }

        /// <summary>
        /// 删除用户文件
        /// </summary>
        /// <param name="domain"></param>
        public static void delUserConfigXml(string domain)
        {
            // A missing file is a no-op, so callers may pass names that were never cached,
            // including the empty string.
            string strDiskPath = API.getUserConfigXmlDiskPath(domain);
            if (File.Exists(strDiskPath))
            {
                File.Delete(strDiskPath);
            }
        }
        /// <summary>
        /// 读取用户配置文件
        /// </summary>
        /// <param name="domain"></param>
        /// <returns></returns>
        public static XmlDocument getUserConfigXml(string domain)
        {
            // The directory is created first so the `Save` below does not fail on a fresh site or
            // after `UpdateDomainDic2` removed it.
            string strSystemDirDiskPath = HttpContext.Current.Server.MapPath(systemDirVirtualPath);
            if (!Directory.Exists(strSystemDirDiskPath))
            {
                Directory.CreateDirectory(strSystemDirDiskPath);
            }

            string strDiskPath = API.getUserConfigXmlDiskPath(domain);
            XmlDocument xmlDoc = new XmlDocument();

            if (!File.Exists(strDiskPath))
            {
                #region 不存在配置文件则写入配置文件
                // Starts from an empty root. The children are only added, and the file only saved,
                // when the lookup returns at least one row.
                xmlDoc.LoadXml("<?xml version=\"1.0\" encoding=\"utf-8\" ?><root></root>");
                // Asks the list endpoint for this one domain with a 60-second timeout. Network or
                // HTTP errors propagate as exceptions. The reply's first line must hold the column
                // names read below.
                DataTable dt = Text2DataTable(getHtmlfromUrl_60s(apiUrl + "?t=0&domain="+HttpUtility.UrlEncode(domain)));
                if (dt != null && dt.Rows.Count > 0)
                {
                    //配置文件加入主域名
                    XmlElement rootNode = (XmlElement)xmlDoc.SelectSingleNode("/root");
                    XmlElement domainNode = xmlDoc.CreateElement("domain");
                    domainNode.InnerText = domain;
                    rootNode.AppendChild(domainNode);

                    XmlElement wsCenterServerNode = xmlDoc.CreateElement("wsCenterServer");
                    // Only the first row is used. A column name missing from the reply's header
                    // line makes the row indexer throw.
                    wsCenterServerNode.InnerText = dt.Rows[0]["wsCenterServer"].ToString();
                    rootNode.AppendChild(wsCenterServerNode);

                    XmlElement wsDomainSysNode = xmlDoc.CreateElement("wsDomainSys");
                    wsDomainSysNode.InnerText = dt.Rows[0]["wsDomainSys"].ToString();
                    rootNode.AppendChild(wsDomainSysNode);

                    XmlElement wsIDNode = xmlDoc.CreateElement("wsID");
                    wsIDNode.InnerText = dt.Rows[0]["wsID"].ToString();
                    rootNode.AppendChild(wsIDNode);

                    XmlElement wsServerNode = xmlDoc.CreateElement("wsServer");
                    wsServerNode.InnerText = dt.Rows[0]["wsServer"].ToString();
                    rootNode.AppendChild(wsServerNode);

                    // Nothing is written when the lookup finds no row, so an unknown domain is
                    // fetched again on every request.
                    xmlDoc.Save(strDiskPath);
                }
                else
                {
                    // Logs the unknown domain, then sends a 404 page. `Response.End` aborts the
                    // request by throwing `ThreadAbortException`, so under normal hosting the
                    // `return` is not reached on this path.
                    writeLog("无效指向[" + domain + "]");//记录错误
                    System.Web.HttpContext.Current.Response.StatusCode = 404;
                    System.Web.HttpContext.Current.Response.Write("<h1>Bad Request</h1><p>访问的域名不存在，未绑定该域名或域名解析错误！</p>");
                    System.Web.HttpContext.Current.Response.End();
                }
                #endregion
            }
            else
            {
                // An existing file is trusted as-is. It changes only when `UpdateDomainDic`,
                // `delUserConfigXml` or `UpdateDomainDic2` removes or rewrites it.
                xmlDoc.Load(strDiskPath);
            }

            return xmlDoc;
        }


        /// <summary>
        /// 更新用户配置文件
        /// </summary>
        /// <param name="domain"></param>
        /// <returns></returns>
        private static XmlDocument updateUserConfigXml(string domain, int wsCenterServer, string wsDomainSys, int wsID, string wsServer)
        {

            #region 取用户文件路径
            // Same directory guard as `getUserConfigXml`, needed because this can run right after
            // `UpdateDomainDic2` deleted the folder.
            string strSystemDirDiskPath = HttpContext.Current.Server.MapPath(systemDirVirtualPath);
            if (!Directory.Exists(strSystemDirDiskPath))
            {
                Directory.CreateDirectory(strSystemDirDiskPath);
            }

            string strDiskPath = API.getUserConfigXmlDiskPath(domain);
            #endregion
            // Builds the file from the given values rather than from a fetch, using the same
            // element names and order that `getUserConfigXml` writes and `getDomain` reads.
            XmlDocument xmlDoc = new XmlDocument();
            xmlDoc.LoadXml("<?xml version=\"1.0\" encoding=\"utf-8\" ?><root></root>");
            #region 写入配置文件


            XmlElement rootNode = (XmlElement)xmlDoc.SelectSingleNode("/root");
            XmlElement domainNode = xmlDoc.CreateElement("domain");
            domainNode.InnerText = domain;
            rootNode.AppendChild(domainNode);

            XmlElement wsCenterServerNode = xmlDoc.CreateElement("wsCenterServer");
            wsCenterServerNode.InnerText = wsCenterServer.ToString();
            rootNode.AppendChild(wsCenterServerNode);

            XmlElement wsDomainSysNode = xmlDoc.CreateElement("wsDomainSys");
            wsDomainSysNode.InnerText = wsDomainSys;
            rootNode.AppendChild(wsDomainSysNode);

            XmlElement wsIDNode = xmlDoc.CreateElement("wsID");
            wsIDNode.InnerText = wsID.ToString();
            rootNode.AppendChild(wsIDNode);

            XmlElement wsServerNode = xmlDoc.CreateElement("wsServer");
            wsServerNode.InnerText = wsServer;
            rootNode.AppendChild(wsServerNode);

            if (File.Exists(strDiskPath))
            {
                File.Delete(strDiskPath);
            }
            xmlDoc.Save(strDiskPath);
            #endregion

            return xmlDoc;
        }
        #endregion

        /// <summary>
        /// 更新用户域名缓存
        /// </summary>
        /// <returns></returns>
        public static int UpdateDomainDic2()
        {
            // Recursively removes every cached config file. Each domain is then fetched again on
            // its next `getUserConfigXml` call. Returns 1 whether or not the directory existed.
            if (Directory.Exists(HttpContext.Current.Server.MapPath(systemDirVirtualPath)))
                Directory.Delete(HttpContext.Current.Server.MapPath(systemDirVirtualPath),true);
            return 1;
        }
        /// <summary>
        /// 更新用户域名缓存
        /// </summary>
        /// <returns></returns>
        public static int UpdateDomainDic()
        {
            #region 读取数据



            // Asks for records changed in the last 30 minutes. `ToString()` formats with the
            // server's current culture, so the endpoint must accept that format.
            DateTime date = System.DateTime.Now.AddMinutes(-30);
            string sDate = date.ToString();

            // Uses the 20-second fetch; a timeout or HTTP error throws out of this method.
            string strSiteList = getHtmlfromUrl(apiUrl + "?t=0&compare_date=" + HttpUtility.UrlEncode(sDate));

            DataTable dt = Text2DataTable(strSiteList);

            // Zero means no changes. An empty body parses to a table with no rows and ends here
            // too.
            if (dt == null || dt.Rows.Count == 0)
                return 0;
            #endregion

            #region 把数据丢到缓存里
            foreach (DataRow mydr in dt.Rows)
            {
                // `SiteStruct` just groups the four values copied into each file.
                // `Convert.ToInt32` throws `FormatException` if either numeric column holds
                // non-numeric text.
                SiteStruct siteStruct = new SiteStruct();
                siteStruct.wsCenterServer = Convert.ToInt32(mydr["wsCenterServer"]);
                siteStruct.wsDomainSys = mydr["wsDomainSys"].ToString();
                siteStruct.wsID = Convert.ToInt32(mydr["wsID"]);
                siteStruct.wsServer = mydr["wsServer"].ToString();

                // Every alias is lowercased so its hash matches the lowercase lookups done by
                // `SetCache` and by hosts reaching `getDomain`.
                string domain1 = mydr["wsDomain1"].ToString().ToLower();
                string domain2 = mydr["wsDomain2"].ToString().ToLower();
                string domain3 = mydr["wsDomain3"].ToString().ToLower();
                string domainMobile = mydr["wsDomainMobile"].ToString().ToLower();
                string domainMobile2 = mydr["wsDomainMobile2"].ToString().ToLower();
                string domain = mydr["wsDomain"].ToString().ToLower();
                string domainSys = mydr["wsDomainSys"].ToString().ToLower();
                    
                // Clears the old file for each alias before rewriting. For an empty name this
                // targets the hash of "", which is only deleted if present.
                delUserConfigXml(domain1);
                delUserConfigXml(domain2);
                delUserConfigXml(domain3);
                delUserConfigXml(domainMobile);
                delUserConfigXml(domain);
                delUserConfigXml(domainSys);
                // Each non-empty alias gets its own file with identical content, so a request on
                // any of them resolves without a remote fetch.
                if (!string.IsNullOrEmpty(domain1))
                {
                    updateUserConfigXml(domain1, siteStruct.wsCenterServer, siteStruct.wsDomainSys, siteStruct.wsID, siteStruct.wsServer);
                }
                if (!string.IsNullOrEmpty(domain2))
                {
                    updateUserConfigXml(domain2, siteStruct.wsCenterServer, siteStruct.wsDomainSys, siteStruct.wsID, siteStruct.wsServer);
                }
                if (!string.IsNullOrEmpty(domain3))
                {
                    updateUserConfigXml(domain3, siteStruct.wsCenterServer, siteStruct.wsDomainSys, siteStruct.wsID, siteStruct.wsServer);
                }

                if (!string.IsNullOrEmpty(domainMobile))
                {
                    updateUserConfigXml(domainMobile, siteStruct.wsCenterServer, siteStruct.wsDomainSys, siteStruct.wsID, siteStruct.wsServer);
                }

                if (!string.IsNullOrEmpty(domainMobile2))
                {
                    updateUserConfigXml(domainMobile2, siteStruct.wsCenterServer, siteStruct.wsDomainSys, siteStruct.wsID, siteStruct.wsServer);
                }

                if (!string.IsNullOrEmpty(domain))
                {
                    updateUserConfigXml(domain, siteStruct.wsCenterServer, siteStruct.wsDomainSys, siteStruct.wsID, siteStruct.wsServer);
                }

                // The system domain is stored too, so a host reduced to its first label by
                // `getDomain` also resolves locally.
                if (!string.IsNullOrEmpty(domainSys))
                {
                    updateUserConfigXml(domainSys, siteStruct.wsCenterServer, siteStruct.wsDomainSys, siteStruct.wsID, siteStruct.wsServer);
                }
            }

            #endregion

            // Reports rows processed, not files written; one row can produce up to seven files.
            return dt.Rows.Count;
        }

        #region 结构体定义
        /// <summary>
        /// 站点结构体
        /// </summary>
        private struct SiteStruct
        {
            public int wsID;//wsID：子域名的id
            public string wsServer;//wsServer：服务器名，宁夏3_i_nx，联通2_i_lt
            public int wsCenterServer;//wsCenterServer：使用的CDN服务器别名
            public string wsDomainSys;//wsDomainSys主域名

            public string wsMiiID;//微控ID
            public DateTime wsTDate;//创建时间
            public DateTime wsEDate;//到期时间
        }

        #endregion

        #region 日志记录

        /// <summary>
        /// 记录日志
        /// </summary>
        /// <param name="strLog"></param>
        private static void writeLog(string strLog)
        {
            // Appends to a monthly file at the site root named by "yyyyMM". Any failure is
            // swallowed so logging can never end the caller's request.
            try
            {
                File.AppendAllText(HttpContext.Current.Server.MapPath("/AlroTix-" + DateTime.Now.ToString("yyyyMM") + ".log"), "\r\n" + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "\r\n" + strLog);
            }
            catch
            {
            }



        }
        #endregion

        #region 字符串生成
        /// <summary>
        /// Hashes the UTF-8 bytes. `BitConverter` gives "AB-CD-…", which becomes 32 lowercase hex
        /// characters with the dashes removed. A null input throws before hashing.
        /// </summary>
        public static string md5(string str)
        {
            MD5CryptoServiceProvider md5 = new MD5CryptoServiceProvider();
            string md5Str = BitConverter.ToString(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(str)));
            md5Str = md5Str.Replace("-", "");
            return md5Str.ToLower();
        }
        #endregion

        #region 分布式缓存
        /// <summary>
        /// The directory holding the per-domain config files. It is shared by the path helpers and
        /// both cache-reset methods.
        /// </summary>
        private static string systemDirName = "system";
        private static string systemDirVirtualPath = "/" + systemDirName;

        /// <summary>
        /// The list endpoint. `t=0` with `domain` fetches one site; `t=0` with `compare_date`
        /// fetches recent changes.
        /// </summary>
        private static string apiUrl = @"http://www.d2.cdnhost.example/manage/domain_list.aspx";
        /// <summary>
        /// Reads the whole body as UTF-8 whatever charset the server declares. It throws after 20
        /// seconds without a response.
        /// </summary>
        private static string getHtmlfromUrl(string url)
        {
            WebRequest request = WebRequest.Create(url);
            request.Timeout = 20000;
            using (WebResponse response = request.GetResponse())
            using (StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
            {
                return reader.ReadToEnd();
            }
        }
        /// <summary>
        /// Identical to `getHtmlfromUrl` except for the 60-second timeout; used for the
        /// single-domain fetch made while serving a request.
        /// </summary>
        private static string getHtmlfromUrl_60s(string url)
        {
            WebRequest request = WebRequest.Create(url);
            request.Timeout = 60000;
            using (WebResponse response = request.GetResponse())
            using (StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
            {
                return reader.ReadToEnd();
            }
        }
        /// <summary>
        /// Parses text whose first line holds tab-separated column names and whose other lines are
        /// rows. "a\tb\nx\ty" gives columns a and b with one row (x, y). All values are strings. A
        /// null input throws. With "\r\n" endings, the "\r" stays on the last column name and on
        /// each last field.
        /// </summary>
        public static DataTable Text2DataTable(string str)
        {
            DataTable dataTable = new DataTable();

            // Appends the final newline so the last line is flushed as a row by the loop below.
            if (!str.EndsWith("\n"))
                str += "\n";
            string strCol = str.Substring(0, str.IndexOf('\n'));

            //为dt增加列
            #region 为dt增加列
            string[] strColArray = strCol.Split('\t');
            int colCount = strColArray.Length;
            for (int i = 0; i < colCount; i++)
            {
                dataTable.Columns.Add(strColArray[i], typeof(string));
            }
            #endregion

            //数据库返回的记录
            #region 为dt增加行
            string tempStr = "";
            int colIndex = 0;
            DataRow dr = dataTable.NewRow();

            // Starts just past the header's newline and builds fields one character at a time.
            for (int i = strCol.Length + 1; i < str.Length; i++)
            {
                if (str[i] == '\t')
                {
                    // A line with more tabs than there are columns throws
                    // `IndexOutOfRangeException` here.
                    dr[colIndex] = tempStr;
                    colIndex++;
                    tempStr = "";
                }
                else if (str[i] == '\n')
                {
                    // Fields missing at the end of a short line stay `DBNull`. A blank line still
                    // adds a row whose first column is "".
                    dr[colIndex] = tempStr;
                    dataTable.Rows.Add(dr);
                    colIndex = 0;
                    tempStr = "";
                    dr = dataTable.NewRow();
                }
                else
                    tempStr += str[i];
            }
            #endregion

            return dataTable;
        }
        #endregion

    }

}
