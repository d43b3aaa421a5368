/*
 * Serves maintenance commands chosen by the "op" query value, compared case-insensitively. "updic"
 * refreshes recently changed domain files, "delalldic" wipes them all, and "getcachedir" prints
 * the physical path of /cache. With no "op" it only writes a test message. An unknown op writes
 * nothing.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace CDNAPI
{
    public class ApiPage : System.Web.UI.Page
    {
        protected System.Web.UI.HtmlControls.HtmlForm form1;

        protected void Page_Load(object sender, EventArgs e)
        {
            // `Response.End` stops the request, so the `ToLower` calls below never see a null op.
            if (string.IsNullOrEmpty(Request.QueryString["op"]))
            {
                Response.Write("测试接口成功！");
                Response.End();
            }
            if (Request.QueryString["op"].ToLower() == "updic")
            {
                int count = API.UpdateDomainDic();
                Response.Write(count);
                Response.End();
                return;
            }
            if (Request.QueryString["op"].ToLower() == "delalldic")
            {
                int count = API.UpdateDomainDic2();
                Response.Write(count);
                Response.End();
                return;
            }
            if (Request.QueryString["op"].ToLower() == "getcachedir")
            {
                // This is the directory whose per-domain subfolders `SetCache` deletes.
                Response.Write(HttpContext.Current.Server.MapPath("/cache"));
                Response.End();
                return;
            }
        }
    }
}
