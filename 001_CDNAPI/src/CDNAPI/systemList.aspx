<%@ Page Language="C#" Inherits="CDNAPI.systemList" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>systemList</title></head>
<body>
<form id="form1" runat="server">
<asp:Repeater ID="rptList" runat="server">
<ItemTemplate><div><%# Eval("wsDomian") %></div>
</ItemTemplate>
</asp:Repeater>
</form>
</body>
</html>
