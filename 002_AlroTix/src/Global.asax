<%@ Application Language="C#" Inherits="AlroTix.Global_asax" %>
