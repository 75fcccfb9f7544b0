<%@ Page Language="C#" AutoEventWireup="false" Inherits="DravoVel.DefaultPage" %>
<%@ Register TagPrefix="dv" Namespace="DravoVel" Assembly="DravoVel" %>
<!DOCTYPE html>
<html>
<head>
  <meta charset="utf-8" />
  <title>Report Jobs</title>
  <link rel="stylesheet" href="styles.css" />
</head>
<body>
<form id="Form1" method="post" runat="server">
<%= TopBlock %>
<h2>Report Jobs</h2>
<dv:HeaderDataList ID="ReportJobsDataList" runat="server" Width="100%" CellPadding="0" CellSpacing="0">
  <HeaderTemplate>
    <table class="list">
      <tr class="header">
        <td class="c-expand"></td>
        <td class="c-status"></td>
        <td class="c-name"><asp:LinkButton runat="server" CommandName="sort" SortColumn="Name" CausesValidation="false">Name</asp:LinkButton></td>
        <td class="c-period"><asp:LinkButton runat="server" CommandName="sort" SortColumn="ReportPeriodText" CausesValidation="false">Report period</asp:LinkButton></td>
        <td class="c-mode"><asp:LinkButton runat="server" CommandName="sort" SortColumn="GenerationMode" CausesValidation="false">Generation</asp:LinkButton></td>
        <td class="c-date"><asp:LinkButton runat="server" CommandName="sort" SortColumn="NextRun" CausesValidation="false">Next run</asp:LinkButton></td>
        <td class="c-date"><asp:LinkButton runat="server" CommandName="sort" SortColumn="LastReportRunTime" CausesValidation="false">Last report</asp:LinkButton></td>
        <td class="c-actions">Actions</td>
      </tr>
      <asp:TableRow ID="NoItemsRow" runat="server" Visible="false"><asp:TableCell ColumnSpan="8" CssClass="empty">No report jobs were found. Create one with "New Report Job".</asp:TableCell></asp:TableRow>
    </table>
  </HeaderTemplate>
  <ItemTemplate>
    <table class="list">
      <asp:TableRow ID="ItemRow" runat="server" CssClass="job">
        <asp:TableCell CssClass="c-expand"><asp:LinkButton ID="ExpandCollapseBtn" runat="server" CommandName="expandcollapse" CausesValidation="false"><img id="ExpandCollapseImg" runat="server" src="img/listcollapsed.gif" alt="" /></asp:LinkButton></asp:TableCell>
        <asp:TableCell ID="StatusCell" runat="server" CssClass="c-status">
          <asp:Label ID="IdLabel" runat="server" CssClass="hidden" Text='<%# Eval("Id") %>' />
          <asp:Label ID="LastReportIdLabel" runat="server" CssClass="hidden" Text='<%# Eval("LastReportId") %>' />
          <asp:Label ID="LastReportStatusLabel" runat="server" CssClass="hidden" Text='<%# Eval("LastReportStatus") %>' />
        </asp:TableCell>
        <asp:TableCell CssClass="c-name"><%# Eval("Name") %></asp:TableCell>
        <asp:TableCell CssClass="c-period"><%# Eval("ReportPeriodText") %></asp:TableCell>
        <asp:TableCell CssClass="c-mode"><%# Eval("GenerationMode") %></asp:TableCell>
        <asp:TableCell CssClass="c-date"><%# Eval("NextRun") %></asp:TableCell>
        <asp:TableCell CssClass="c-date"><%# Eval("LastReportRunTime") %> <%# Eval("LastReportStatusText") %></asp:TableCell>
        <asp:TableCell CssClass="c-actions">
          <asp:HyperLink ID="ViewLastReportLink" runat="server" Target="_blank" ToolTip="View last report"><img id="ViewLastReportImg" runat="server" src="img/view.gif" alt="View" /></asp:HyperLink>
          <asp:LinkButton ID="EmailLastReportBtn" runat="server" CommandName="emaillastreport" CausesValidation="false" ToolTip="E-mail last report"><img id="EmailLastReportImg" runat="server" src="img/email.gif" alt="E-mail" /></asp:LinkButton>
          <asp:LinkButton ID="PropertiesBtn" runat="server" CommandName="properties" CausesValidation="false" ToolTip="Properties"><img id="PropertiesImg" runat="server" src="img/properties.gif" alt="Properties" /></asp:LinkButton>
          <asp:LinkButton ID="RunBtn" runat="server" CommandName="run" CausesValidation="false" ToolTip="Run now"><img id="RunImg" runat="server" src="img/run.gif" alt="Run" /></asp:LinkButton>
          <asp:LinkButton ID="CreateCopyBtn" runat="server" CommandName="createcopy" CausesValidation="false" ToolTip="Create copy"><img id="CreateCopyImg" runat="server" src="img/copy.gif" alt="Copy" /></asp:LinkButton>
          <asp:LinkButton ID="DeleteBtn" runat="server" CommandName="delete" CausesValidation="false" ToolTip="Delete" OnClientClick="return confirm('Delete this report job and all its reports?');"><img id="DeleteImg" runat="server" src="img/delete.gif" alt="Delete" /></asp:LinkButton>
          <div id="RecipientsPromptDiv" runat="server" visible="false" class="prompt">
            E-mail the last report to (separate addresses with ";"):<br />
            <asp:TextBox ID="RecipientsTxt" runat="server" Columns="50" />
            <asp:RequiredFieldValidator ID="RecipientsRFV" runat="server" ControlToValidate="RecipientsTxt" ErrorMessage="Enter at least one address." Display="Dynamic" />
            <br /><asp:LinkButton ID="ConfirmSendReportToEmailBtn" runat="server" CommandName="confirmSendReportToEmail">Send</asp:LinkButton>
            <asp:LinkButton ID="CancelSendReportToEmailBtn" runat="server" CommandName="cancelSendReportToEmail" CausesValidation="false">Cancel</asp:LinkButton>
          </div>
        </asp:TableCell>
      </asp:TableRow>
      <asp:TableRow ID="ReportsListTR" runat="server">
        <asp:TableCell ColumnSpan="8" CssClass="reports">
          <dv:HeaderDataList ID="ReportsDatalist" runat="server" Width="100%" CellPadding="0" CellSpacing="0">
            <HeaderTemplate>
              <table class="list">
                <tr class="header"><td class="c-status"></td><td class="c-period">Report period</td><td class="c-mode">Run</td><td class="c-date">Started</td><td class="c-date">Finished</td><td>Status</td><td class="c-actions">Actions</td></tr>
                <asp:TableRow ID="NoReportItemsRow" runat="server" Visible="false"><asp:TableCell ColumnSpan="7" CssClass="empty">No reports were generated yet.</asp:TableCell></asp:TableRow>
              </table>
            </HeaderTemplate>
            <ItemTemplate>
              <table class="list">
                <asp:TableRow ID="ReportItemRow" runat="server" CssClass="report">
                  <asp:TableCell ID="FirstCell" runat="server" CssClass="c-status">
                    <asp:Label ID="ReportIdLabel" runat="server" CssClass="hidden" Text='<%# Eval("ReportId") %>' />
                    <asp:Label ID="StatusLabel" runat="server" CssClass="hidden" Text='<%# Eval("Status") %>' />
                  </asp:TableCell>
                  <asp:TableCell CssClass="c-period"><%# Eval("ReportPeriodText") %></asp:TableCell>
                  <asp:TableCell CssClass="c-mode"><%# Eval("RunTypeText") %></asp:TableCell>
                  <asp:TableCell CssClass="c-date"><%# Eval("GenerationStarted") %></asp:TableCell>
                  <asp:TableCell CssClass="c-date"><%# Eval("GenerationFinished") %></asp:TableCell>
                  <asp:TableCell><%# Eval("StatusText") %></asp:TableCell>
                  <asp:TableCell CssClass="c-actions">
                    <asp:HyperLink ID="ReportViewLink" runat="server" Target="_blank" ToolTip="View"><img id="ReportViewImg" runat="server" src="img/view.gif" alt="View" /></asp:HyperLink>
                    <asp:LinkButton ID="ReportEmailBtn" runat="server" CommandName="emailreport" CausesValidation="false" ToolTip="E-mail"><img id="ReportEmailImg" runat="server" src="img/email.gif" alt="E-mail" /></asp:LinkButton>
                    <asp:LinkButton ID="ReportRunBtn" runat="server" CommandName="run" CausesValidation="false" ToolTip="Re-run"><img id="ReportRunImg" runat="server" src="img/run.gif" alt="Re-run" /></asp:LinkButton>
                    <asp:LinkButton ID="ReportStopBtn" runat="server" CommandName="stop" CausesValidation="false" ToolTip="Stop"><img id="ReportStopImg" runat="server" src="img/stop.gif" alt="Stop" /></asp:LinkButton>
                    <asp:LinkButton ID="ReportDeleteBtn" runat="server" CommandName="delete" CausesValidation="false" ToolTip="Delete" OnClientClick="return confirm('Delete this report?');"><img id="ReportDeleteImg" runat="server" src="img/delete.gif" alt="Delete" /></asp:LinkButton>
                    <div id="RecipientsPromptDiv2" runat="server" visible="false" class="prompt">
                      E-mail this report to (separate addresses with ";"):<br />
                      <asp:TextBox ID="RecipientsTxt2" runat="server" Columns="50" />
                      <asp:RequiredFieldValidator ID="RecipientsRFV2" runat="server" ControlToValidate="RecipientsTxt2" ErrorMessage="Enter at least one address." Display="Dynamic" />
                      <br /><asp:LinkButton ID="ConfirmSendReportToEmailBtn2" runat="server" CommandName="confirmSendReportToEmail">Send</asp:LinkButton>
                      <asp:LinkButton ID="CancelSendReportToEmailBtn2" runat="server" CommandName="cancelSendReportToEmail" CausesValidation="false">Cancel</asp:LinkButton>
                    </div>
                  </asp:TableCell>
                </asp:TableRow>
              </table>
            </ItemTemplate>
          </dv:HeaderDataList>
        </asp:TableCell>
      </asp:TableRow>
    </table>
  </ItemTemplate>
</dv:HeaderDataList>
<%= BottomBlock %>
</form>
</body>
</html>
