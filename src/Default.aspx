<%@ Page Language="vb" AutoEventWireup="false" %>
<% DB.LSBAct.DAT.BasicData.CheckSession(Me, Session("Default_UserName"), 1) %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>傳票審核</title></head>
<frameset rows="260,*">
    <frame name="Top" src="FrmSearch.aspx?<%= Request.QueryString.ToString() %>" />
    <frame name="Bottom" src="about:blank" />
</frameset>
</html>
