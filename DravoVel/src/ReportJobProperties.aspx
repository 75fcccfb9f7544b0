<%@ Page Language="C#" AutoEventWireup="false" Inherits="DravoVel.ReportJobProperties" %>
<!DOCTYPE html>
<html>
<head>
  <meta charset="utf-8" />
  <title>Report Job Properties</title>
  <link rel="stylesheet" href="styles.css" />
</head>
<body>
<form id="Form1" method="post" runat="server">
<%= TopBlock %>
<h2>Report Job Properties</h2>
<table class="form">
  <tr><td>Name:</td><td>
    <asp:TextBox ID="ReportJobNameTxt" runat="server" Columns="50" MaxLength="255" />
    <asp:RequiredFieldValidator ID="ReportJobNameRFV" runat="server" ControlToValidate="ReportJobNameTxt" ErrorMessage="Enter a name." Display="Dynamic" />
  </td></tr>
  <tr><td>Report period:</td><td>
    <asp:RadioButton ID="PeriodStaticRB" runat="server" GroupName="Period" AutoPostBack="true" Checked="true" Text="Static period" /><br />
    &nbsp;&nbsp;&nbsp;<asp:Label ID="StaticPeriodFromLabel" runat="server" AssociatedControlID="StaticPeriodFromTxt">From</asp:Label>
    <asp:TextBox ID="StaticPeriodFromTxt" runat="server" Columns="12" />
    <asp:ImageButton ID="SelectStaticPeriodFromDateBtn" runat="server" ImageUrl="img/schedule.gif" CausesValidation="false" OnClientClick="return false;" />
    <asp:RequiredFieldValidator ID="StaticPeriodFromRFV" runat="server" ControlToValidate="StaticPeriodFromTxt" ErrorMessage="Enter a date." Display="Dynamic" />
    <asp:CustomValidator ID="StaticPeriodFromCV" runat="server" ControlToValidate="StaticPeriodFromTxt" ErrorMessage="Not a date." Display="Dynamic" />
    <asp:Label ID="StaticPeriodToLabel" runat="server" AssociatedControlID="StaticPeriodToTxt">to</asp:Label>
    <asp:TextBox ID="StaticPeriodToTxt" runat="server" Columns="12" />
    <asp:ImageButton ID="SelectStaticPeriodToDateBtn" runat="server" ImageUrl="img/schedule.gif" CausesValidation="false" OnClientClick="return false;" />
    <asp:RequiredFieldValidator ID="StaticPeriodToRFV" runat="server" ControlToValidate="StaticPeriodToTxt" ErrorMessage="Enter a date." Display="Dynamic" />
    <asp:CustomValidator ID="StaticPeriodToCV" runat="server" ControlToValidate="StaticPeriodToTxt" ErrorMessage="Not a date." Display="Dynamic" />
    <asp:CustomValidator ID="StaticPeriodCV" runat="server" ErrorMessage="The period must not end before it starts." Display="Dynamic" />
    <asp:Label ID="StaticPeriodDescLabel" runat="server">(both days included)</asp:Label><br />
    <asp:RadioButton ID="PeriodDynamicRB" runat="server" GroupName="Period" AutoPostBack="true" Text="Dynamic period" /><br />
    &nbsp;&nbsp;&nbsp;<asp:Label ID="DynamicPeriodLastLabel" runat="server" Enabled="false">Last</asp:Label>
    <asp:TextBox ID="DynamicPeriodLengthTxt" runat="server" Columns="4" Enabled="false" />
    <asp:DropDownList ID="DynamicPeriodLengthUnitDDL" runat="server" Enabled="false" />
    <asp:RequiredFieldValidator ID="DynamicPeriodLengthRFV" runat="server" ControlToValidate="DynamicPeriodLengthTxt" ErrorMessage="Enter a length." Display="Dynamic" Enabled="false" />
    <asp:RangeValidator ID="DynamicPeriodLengthRV" runat="server" ControlToValidate="DynamicPeriodLengthTxt" Type="Integer" MinimumValue="1" MaximumValue="1000" ErrorMessage="From 1 to 1000." Display="Dynamic" Enabled="false" />
    <asp:Label ID="DynamicPeriodDescLabel" runat="server" Enabled="false">(whole days, weeks or months before the run)</asp:Label>
  </td></tr>
  <tr><td>Included data:</td><td>
    <asp:CheckBoxList ID="IncludedDataCBL" runat="server" AutoPostBack="true" RepeatColumns="3" />
    <asp:CustomValidator ID="IncludedDataCV" runat="server" ErrorMessage="Check at least one kind of traffic." Display="Dynamic" />
  </td></tr>
  <tr><td>Grouping:</td><td>
    <asp:RadioButton ID="NoGroupingRB" runat="server" GroupName="Grouping" AutoPostBack="true" Checked="true" Text="No grouping" /><br />
    <asp:RadioButton ID="GroupByRB" runat="server" GroupName="Grouping" AutoPostBack="true" Text="Group by" />
    <asp:DropDownList ID="GroupByDDL" runat="server" AutoPostBack="true" Enabled="false" />
    <asp:CustomValidator ID="ResultEntriesLimitCheckerCV" runat="server" ErrorMessage="This grouping gives more than 1000 entries for the period." Display="Dynamic" Enabled="false" /><br />
    <asp:CheckBox ID="IncludeGraphsCB" runat="server" Text="Include graphs" /><br />
    <asp:Label ID="SortResultsByLabel" runat="server" AssociatedControlID="SortResultsByDDL" Enabled="false">Sort results by</asp:Label>
    <asp:DropDownList ID="SortResultsByDDL" runat="server" AutoPostBack="true" Enabled="false" /><br />
    <asp:CheckBox ID="LimitNumberOfResultsCB" runat="server" AutoPostBack="true" Enabled="false" Text="Show only the first" />
    <asp:TextBox ID="MaximumResultsTxt" runat="server" Columns="5" Enabled="false" /> entries
    <asp:RequiredFieldValidator ID="MaximumResultsRFV" runat="server" ControlToValidate="MaximumResultsTxt" ErrorMessage="Enter a number." Display="Dynamic" Enabled="false" />
    <asp:RangeValidator ID="MaximumResultsRV" runat="server" ControlToValidate="MaximumResultsTxt" Type="Integer" MinimumValue="1" MaximumValue="1000" ErrorMessage="From 1 to 1000." Display="Dynamic" Enabled="false" />
  </td></tr>
  <tr><td>Generation:</td><td>
    <asp:RadioButton ID="ManualGenerationRB" runat="server" GroupName="Generation" AutoPostBack="true" Checked="true" Text="Manual" /><br />
    <asp:RadioButton ID="AutoGenerationRB" runat="server" GroupName="Generation" AutoPostBack="true" Text="Automatic" /><br />
    &nbsp;&nbsp;&nbsp;<asp:Label ID="AutoGenerateNextRunLabel" runat="server" AssociatedControlID="AutoGenerateNextRunDateTxt" Enabled="false">Next run on</asp:Label>
    <asp:TextBox ID="AutoGenerateNextRunDateTxt" runat="server" Columns="12" Enabled="false" />
    <asp:ImageButton ID="AutoGenerateNextRunDateBtn" runat="server" ImageUrl="img/schedule_grayed.gif" CausesValidation="false" OnClientClick="return false;" Enabled="false" />
    <asp:RequiredFieldValidator ID="AutoGenerateNextRunDateRFV" runat="server" ControlToValidate="AutoGenerateNextRunDateTxt" ErrorMessage="Enter a date." Display="Dynamic" Enabled="false" />
    <asp:CustomValidator ID="AutoGenerateNextRunDateCV" runat="server" ControlToValidate="AutoGenerateNextRunDateTxt" ErrorMessage="Not a date." Display="Dynamic" Enabled="false" />
    <asp:Label ID="AutoGenerateAtLabel" runat="server" AssociatedControlID="AutoGenerateNextRunTimeTxt" Enabled="false">at</asp:Label>
    <asp:TextBox ID="AutoGenerateNextRunTimeTxt" runat="server" Columns="8" Enabled="false" />
    <asp:RequiredFieldValidator ID="AutoGenerateNextRunTimeRFV" runat="server" ControlToValidate="AutoGenerateNextRunTimeTxt" ErrorMessage="Enter a time." Display="Dynamic" Enabled="false" />
    <asp:CustomValidator ID="AutoGenerateNextRunTimeCV" runat="server" ControlToValidate="AutoGenerateNextRunTimeTxt" ErrorMessage="Not a time." Display="Dynamic" Enabled="false" />
    <asp:CustomValidator ID="NextRunDateCV" runat="server" ErrorMessage="The next run must not be in the past." Display="Dynamic" Enabled="false" /><br />
    &nbsp;&nbsp;&nbsp;<asp:CheckBox ID="EnableAutoGeneratePeriodCB" runat="server" AutoPostBack="true" Enabled="false" Text="Repeat every" />
    <asp:TextBox ID="AutoGeneratePeriodLengthTxt" runat="server" Columns="4" Enabled="false" />
    <asp:DropDownList ID="AutoGeneratePeriodLengthUnitDDL" runat="server" Enabled="false" />
    <asp:RequiredFieldValidator ID="AutoGeneratePeriodLengthRFV" runat="server" ControlToValidate="AutoGeneratePeriodLengthTxt" ErrorMessage="Enter a length." Display="Dynamic" Enabled="false" />
    <asp:RangeValidator ID="AutoGeneratePeriodLengthRV" runat="server" ControlToValidate="AutoGeneratePeriodLengthTxt" Type="Integer" MinimumValue="1" MaximumValue="1000" ErrorMessage="From 1 to 1000." Display="Dynamic" Enabled="false" />
  </td></tr>
  <tr><td>Stored reports:</td><td>
    Keep at most <asp:TextBox ID="MaximumStoredReportsTxt" runat="server" Columns="5" /> reports (0 keeps all)
    <asp:RequiredFieldValidator ID="MaximumStoredReportsRFV" runat="server" ControlToValidate="MaximumStoredReportsTxt" ErrorMessage="Enter a number." Display="Dynamic" />
    <asp:RangeValidator ID="MaximumStoredReportsRV" runat="server" ControlToValidate="MaximumStoredReportsTxt" Type="Integer" MinimumValue="0" MaximumValue="1000" ErrorMessage="From 0 to 1000." Display="Dynamic" />
  </td></tr>
  <tr><td>E-mail:</td><td>
    <asp:CheckBox ID="EmailReportCB" runat="server" AutoPostBack="true" Text="Send each report to" />
    <asp:TextBox ID="EmailReportToAddressesTxt" runat="server" Columns="50" Enabled="false" /> (separate addresses with ";")
  </td></tr>
</table>
<p><asp:LinkButton ID="SaveBtn" runat="server">Save</asp:LinkButton> &nbsp; <asp:LinkButton ID="CancelBtn" runat="server" CausesValidation="false">Cancel</asp:LinkButton></p>
<%= BottomBlock %>
</form>
</body>
</html>
