/*
 * Test page whose "op" query value, compared case-insensitively, picks an action: no value writes
 * a fixed success message, "updic" and "delalldic" write the integer returned by
 * API.UpdateDomainDic or UpdateDomainDic2, and "getcachedir" writes the physical path of the
 * site's /cache folder.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Data.SqlClient;
using System.Security.Cryptography;
using CDNAPI;

public partial class test1288 : System.Web.UI.Page
{
    public string Delay;

    public int DataCount;

    public string LastUpDate;

    string domain;


    protected void Page_Load(object sender, EventArgs e)
    {
        if (string.IsNullOrEmpty(Request.QueryString["op"]))
        {
            Response.Write("测试接口成功！");
            // Response.End stops the page here so nothing is rendered after the written text; an
            // op matching no branch falls through to normal page rendering.
            Response.End();
        }
        else if (Request.QueryString["op"].ToLower() == "updic")
        {

            int result = API.UpdateDomainDic();
            Response.Write(result);
            Response.End();
        }
        else if (Request.QueryString["op"].ToLower() == "delalldic")
        {
            int result = API.UpdateDomainDic2();
            Response.Write(result);
            Response.End();
        }
        else if(Request.QueryString["op"].ToLower() == "getcachedir")
        {
            Response.Write(HttpContext.Current.Server.MapPath("/cache"));
            Response.End();
        }
    }
}
