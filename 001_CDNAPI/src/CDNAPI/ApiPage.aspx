<%@ Page Language="C#" Inherits="CDNAPI.ApiPage" %>
<form id="form1" runat="server"></form>
