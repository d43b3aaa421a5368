/*
 * Builds a table of domain names, one from the root/domain node of each XML file in the
 * application's system folder, leaving out domains that contain "web", and binds it to the rptList
 * repeater. Any failure is rethrown unchanged.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.IO;
using System.Xml;
using System.Data;

namespace CDNAPI
{
    public partial class systemList : System.Web.UI.Page
    {
        protected void Page_Load(object sender, EventArgs e)
        {
            DataTable dt = new DataTable();
            dt.Columns.Add("wsDomian", typeof(string));
            string systemDir = AppDomain.CurrentDomain.BaseDirectory + @"\system";
            try
            {
                DirectoryInfo dirInfo = new DirectoryInfo(systemDir);
                foreach (FileInfo file in dirInfo.GetFiles("*.xml"))
                {
                    XmlDocument xmldoc = new XmlDocument();
                    xmldoc.Load(systemDir + @"\" + file.Name);
                    // A file without a root/domain node makes SelectSingleNode return null, so
                    // InnerText throws.
                    string domain = xmldoc.SelectSingleNode("root/domain").InnerText;
                    // The match is case-sensitive, so "WEB" is kept.
                    if (domain.IndexOf("web")>-1)
                    {
                        continue;
                    }
                    dt.Rows.Add(
                        domain
                       );
                }
                rptList.DataSource = dt;
                rptList.DataBind();
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
