<%@ Page Language="C#" AutoEventWireup="false" Inherits="DravoVel.ErrorPage" %>
<!DOCTYPE html>
<html>
<head>
  <meta charset="utf-8" />
  <title>Error</title>
  <link rel="stylesheet" href="styles.css" />
</head>
<body>
<form id="Form1" method="post" runat="server">
<%= TopBlock %>
<h2>Error</h2>
<p class="error"><span id="ErrMsgSpan" runat="server"></span></p>
<p><a href="Default.aspx">Back to the report jobs</a></p>
<%= BottomBlock %>
</form>
</body>
</html>
