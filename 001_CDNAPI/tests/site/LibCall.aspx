<%@ Page Language="C#" %>
<%-- The tests' own page: it makes the library calls that no page of the program makes. --%>
<script runat="server">
    protected void Page_Load(object sender, EventArgs e)
    {
        switch (Request["call"])
        {
            case "RunAPI": Response.Write(CDNAPI.API.RunAPI(Request["arg"])); break;
            case "ChangeImageMD5": CDNAPI.ImageApi.ChangeImageMD5(Context, Request["arg"]); break;
            case "WriteImageContentType": CDNAPI.ImageApi.WriteImageContentType(Context, Request["arg"]); break;
            case "WriteContentType": CDNAPI.ImageApi.WriteContentType(Context, Request["arg"]); break;
        }
        Response.End();
    }
</script>
