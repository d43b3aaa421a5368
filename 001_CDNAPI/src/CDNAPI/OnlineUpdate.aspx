<%@ Page Language="C#" Inherits="CDNAPI.OnlineUpdate" %>
<form id="form1" runat="server"></form>
