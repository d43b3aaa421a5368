/*
 * Updates the site in place when the "token" query value equals the stored token. It lists the FTP
 * root, mirrors every file and folder into the site's physical root, then starts iisreset to
 * restart IIS and replies with a JSON status. `GetFtpFileList2` marks directories with a trailing
 * "//"; `DownLoadAllFiles` uses that marker to recurse and calls `DownloadFTP` for each file. Any
 * other request gets a "-1" JSON reply.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Net;
using System.IO;
using System.Diagnostics;
using System.Text;
using System.Text.RegularExpressions;

namespace CDNAPI
{
    public class OnlineUpdate : System.Web.UI.Page
    {
        private string token = "UPDATE_TOKEN_PLACEHOLDER";
        string ftpServer = "ftp://files.m9.cdnhost.example/";
        private string ftpUserName = "ftpUser";
        private string ftpUserPwd = "FTP_PASSWORD_PLACEHOLDER";
        /// <summary>
        /// Set per request to the physical site root before the recursive download starts.
        /// </summary>
        private string ftpDefaultUrl;
        protected System.Web.UI.HtmlControls.HtmlForm form1;

        protected void Page_Load(object sender, EventArgs e)
        {
            if (!string.IsNullOrEmpty(Request.QueryString["token"]))
            {
                // Exact, case-sensitive string comparison.
                if (Request.QueryString["token"] == token)
                {
                    ftpDefaultUrl = Request.MapPath("/");
                    // Any FTP or file error propagates from here before iisreset runs. Files
                    // copied so far stay replaced and no success reply is sent.
                    DownLoadAllFiles(ftpServer, ftpDefaultUrl);
                    // `Process.Start` returns without waiting, so the success reply is written
                    // while the restart is still under way.
                    Process.Start("iisreset");
                    Response.Write("{\"state\":\"200\",\"msg\":\"更新升级成功！\"}");
                    Response.End();
                }
                else
                {
                    Response.Write("{\"state\":\"-1\",\"msg\":\"无权访问！\"}");
                    Response.End();
                }
            }
            else
            {
                Response.Write("{\"state\":\"-1\",\"msg\":\"无权访问！\"}");
                Response.End();
            }
        }

        public void DownloadFtpFile(string userId, string pwd, string ftpUrl, string filePath, string fileName)
        {
            FtpWebRequest reqFTP = null;
            FtpWebResponse response = null;
            try
            {
                string onlyFileName = System.IO.Path.GetFileName(fileName);
                string newFileName = filePath + "\\" + onlyFileName;
                string url = "ftp://" + ftpUrl + "/" + fileName;

                // `FileMode.Create` truncates an existing file. It is opened before connecting, so
                // a failed request leaves an empty file behind.
                FileStream outputStream = new FileStream(newFileName, FileMode.Create);

                reqFTP = (FtpWebRequest)FtpWebRequest.Create(new Uri(url));
                reqFTP.Credentials = new NetworkCredential(userId, pwd);
                reqFTP.UseBinary = true;
                reqFTP.UsePassive = true;
                reqFTP.KeepAlive = true;
                reqFTP.Method = WebRequestMethods.Ftp.DownloadFile;

                response = (FtpWebResponse)reqFTP.GetResponse();
                Stream ftpStream = response.GetResponseStream();
                // Copies in 2 KB blocks until `Read` returns 0 at the end of the stream.
                int bufferSize = 2048;
                int readCount;
                byte[] buffer = new byte[bufferSize];
                readCount = ftpStream.Read(buffer, 0, bufferSize);
                while (readCount > 0)
                {
                    outputStream.Write(buffer, 0, readCount);
                    readCount = ftpStream.Read(buffer, 0, bufferSize);
                }
                ftpStream.Close();
                outputStream.Close();
                response.Close();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Unlike `DownloadFtpFile`, `FtpUri` already carries the scheme, and the file keeps its
        /// listed name: `SavePath` "C:\site" with `FileName` "a.dll" writes C:\site\a.dll.
        /// </summary>
        public void DownloadFTP(string FtpUri, string User, string Password, string FileName, string SavePath)
        {
            SavePath = SavePath + "\\" + FileName;
            try
            {
                FtpWebRequest ftp;
                FileStream outputStream = new FileStream(SavePath, FileMode.Create);
                ftp = (FtpWebRequest)WebRequest.Create(new Uri(FtpUri + "/" + FileName));
                ftp.Method = WebRequestMethods.Ftp.DownloadFile;
                ftp.UseBinary = true;
                ftp.Credentials = new NetworkCredential(User, Password);
                ftp.UsePassive = true;
                ftp.KeepAlive = true;
                FtpWebResponse response = (FtpWebResponse)ftp.GetResponse();
                Stream ftpStream = response.GetResponseStream();
                int bufferSize = 2048;
                int readCount;
                byte[] buffer = new byte[bufferSize];

                readCount = ftpStream.Read(buffer, 0, bufferSize);
                while (readCount > 0)
                {
                    outputStream.Write(buffer, 0, readCount);
                    readCount = ftpStream.Read(buffer, 0, bufferSize);
                }
                ftpStream.Close();
                outputStream.Close();
                response.Close();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// Fetches over HTTP into `filename` and reports any failure as false instead of throwing.
        /// </summary>
        private bool DownloadFile(string URL, string filename)
        {
            try
            {
                System.Net.HttpWebRequest request = (System.Net.HttpWebRequest)System.Net.HttpWebRequest.Create(URL);
                System.Net.HttpWebResponse response = (System.Net.HttpWebResponse)request.GetResponse();
                System.IO.Stream st = response.GetResponseStream();
                System.IO.Stream so = new System.IO.FileStream(filename, System.IO.FileMode.Create);
                byte[] by = new byte[1024];
                int osize = st.Read(by, 0, by.Length);
                while (osize > 0)
                {
                    so.Write(by, 0, osize);
                    osize = st.Read(by, 0, by.Length);
                }
                so.Close();
                st.Close();
                response.Close();
                request.Abort();
                return true;
            }
            catch (System.Exception)
            {
                return false;
            }

        }

        public void DownLoadAllFiles(string FtpPath, string savePath)
        {
            List<string> fileList = GetFtpFileList2(FtpPath);
            for (int n = 0; n < fileList.Count; n++)
            {
                if (!fileList[n].Contains("//"))
                {
                    DownloadFTP(FtpPath, ftpUserName, ftpUserPwd, fileList[n], savePath);
                }
                else
                {
                    string srcUrl = FtpPath + @"/" + fileList[n].Replace("//", "");
                    string destPath = Path.Combine(savePath, fileList[n].Replace("//", ""));
                    if (!System.IO.Directory.Exists(destPath))
                    {
                        Directory.CreateDirectory(destPath);
                    }
                    DownLoadAllFiles(srcUrl, destPath);
                }
            }
        }

        /// <summary>
        ///  得到FTP指定文件夹下所有文件和子文件
        /// </summary>
        /// <param name="ftpAdd">ftp://192.168.1.1/文件夹1</param>
        public string[] GetFtpFileList(string ftpAdd)
        {
            // Joins the listing lines with "@" and splits them again, so names containing "@" come
            // back split. An empty listing makes `Remove(-1, 1)` throw, and the catch turns that
            // into null.
            string uri = ftpAdd; //这里是一个文件夹 

            FtpWebRequest ftpWebRequest = (FtpWebRequest)WebRequest.Create(new Uri(uri));
            ftpWebRequest.UseBinary = true;
            ftpWebRequest.Credentials = new NetworkCredential(ftpUserName, ftpUserPwd);

            if (ftpWebRequest != null)
            {
                StringBuilder result = new StringBuilder();

                ftpWebRequest.Method = WebRequestMethods.Ftp.ListDirectoryDetails;//列表 

                try
                {
                    WebResponse webResponse = ftpWebRequest.GetResponse();
                    StreamReader reader = new StreamReader(webResponse.GetResponseStream(), Encoding.UTF8);
                    string line = reader.ReadLine();
                    while (line != null)
                    {
                        result.Append(line);
                        result.Append("@");
                        line = reader.ReadLine();
                    }
                    reader.Close();
                    webResponse.Close();

                    result.Remove(result.ToString().LastIndexOf("@"), 1);
                    return result.ToString().Split('@');
                }
                catch (Exception) { return null; }
            }
            else
            { return null; }
        }

        /// <summary>
        /// Parses each Unix-style detail line; entries of type "d" get a "//" suffix that
        /// `DownLoadAllFiles` treats as a folder. A line the pattern does not match, such as a
        /// "total" header, adds an empty string.
        /// </summary>
        public List<string> GetFtpFileList2(string RequestPath)
        {
            List<string> FtpPathList = new List<string>();
            try
            {
                string uri = RequestPath; //这里是一个文件夹 
                FtpWebRequest ftpRequest = (FtpWebRequest)WebRequest.Create(new Uri(uri));
                ftpRequest.Credentials = new NetworkCredential(ftpUserName, ftpUserPwd);
                ftpRequest.Method = WebRequestMethods.Ftp.ListDirectoryDetails;

                WebResponse response = ftpRequest.GetResponse();
                StreamReader streamReader = new StreamReader(response.GetResponseStream());
                string line = streamReader.ReadLine();
                while (line != null)
                {
                    #region 正则表达式
                    // "drwxr-xr-x 2 user group 4096 Jan 5 12:30 bin" yields dir "d" and filename
                    // "bin". Type "l" entries count as files, and their name includes the " ->
                    // target" text.
                    string reg = @"^(?<dir>[\-ld])(?<permission>[\-rwx]{9})\s+(?<filecode>\d+)\s+(?<owner>\w+)\s+(?<group>\w+)\s+(?<size>\d+)\s+(?<month>\w{3})\s+(?<day>\d{1,2})\s+(?<timeyear>[\d:]{4,5})\s+(?<filename>(.*))$";
                    Match regMatch = new Regex(reg).Match(line);
                    string dir = regMatch.Groups["dir"].ToString();
                    string filename = regMatch.Groups["filename"].ToString();
                    #endregion

                    if (dir.Equals("d"))
                    {
                        FtpPathList.Add(filename + "//");
                    }
                    else
                    {
                        FtpPathList.Add(filename);
                    }
                    line = streamReader.ReadLine();
                }
                streamReader.Close();
                response.Close();
                return FtpPathList;
            }
            catch (Exception e)
            {
                throw e;
            }
        }
    }
}
