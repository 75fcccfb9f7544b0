<%@ Page Language="C#" AutoEventWireup="false" Inherits="DravoVel.Configuration" %>
<!DOCTYPE html>
<html>
<head>
  <meta charset="utf-8" />
  <title>Configuration</title>
  <link rel="stylesheet" href="styles.css" />
</head>
<body>
<form id="Form1" method="post" runat="server">
<%= TopBlock %>
<h2>Configuration</h2>
<p id="DBSettingsWarningParagraph" runat="server" class="error">The database connection is not configured yet. Enter its settings and apply them.</p>
<h3>Database</h3>
<table class="form">
  <tr><td>Server:</td><td><asp:TextBox ID="DBServerNameTxt" runat="server" Columns="30" /></td></tr>
  <tr><td>Port:</td><td><asp:TextBox ID="DBServerPortTxt" runat="server" Columns="6" /> (0 for the default)</td></tr>
  <tr><td>Database name:</td><td><asp:TextBox ID="DBDatabaseNameTxt" runat="server" Columns="30" /></td></tr>
  <tr><td>Authentication:</td><td>
    <asp:DropDownList ID="DBAuthTypeDDL" runat="server">
      <asp:ListItem>Windows authentication</asp:ListItem>
      <asp:ListItem>SQL Server authentication</asp:ListItem>
    </asp:DropDownList></td></tr>
  <tr><td>User name:</td><td><asp:TextBox ID="DBUsernameTxt" runat="server" Columns="30" /></td></tr>
  <tr><td>Password:</td><td><asp:TextBox ID="DBPasswordTxt" runat="server" Columns="30" TextMode="Password" /></td></tr>
  <tr><td></td><td><asp:Button ID="DBTestBtn" runat="server" Text="Test database connection" /> <asp:Button ID="DBApplyBtn" runat="server" Text="Apply database settings" /></td></tr>
</table>
<h3>E-mail (SMTP)</h3>
<table class="form">
  <tr><td>SMTP server:</td><td><asp:TextBox ID="SmtpServerTxt" runat="server" Columns="30" /></td></tr>
  <tr><td>Port:</td><td><asp:TextBox ID="SmtpPortTxt" runat="server" Columns="6" /></td></tr>
  <tr><td>User name:</td><td><asp:TextBox ID="SmtpUsernameTxt" runat="server" Columns="30" /> (empty: no authentication)</td></tr>
  <tr><td>Password:</td><td><asp:TextBox ID="SmtpPasswordTxt" runat="server" Columns="30" TextMode="Password" /></td></tr>
  <tr><td>From address:</td><td><asp:TextBox ID="SmtpFromTxt" runat="server" Columns="30" /></td></tr>
  <tr><td></td><td><asp:Button ID="SmtpApplyBtn" runat="server" Text="Apply SMTP settings" /></td></tr>
</table>
<%= BottomBlock %>
</form>
</body>
</html>
