<%@ Page Language="C#" Inherits="LordaRo.SetCache" %>
