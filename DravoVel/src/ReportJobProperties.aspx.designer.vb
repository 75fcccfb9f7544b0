Option Strict On
Option Explicit On


Partial Public Class ReportJobProperties

    '''<summary>
    '''Form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''ReportJobNameTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ReportJobNameTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''ReportJobNameRFV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ReportJobNameRFV As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''PeriodStaticRB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PeriodStaticRB As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''StaticPeriodFromLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StaticPeriodFromLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''StaticPeriodFromTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StaticPeriodFromTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''SelectStaticPeriodFromDateBtn control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SelectStaticPeriodFromDateBtn As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''StaticPeriodFromRFV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StaticPeriodFromRFV As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''StaticPeriodFromCV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StaticPeriodFromCV As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''StaticPeriodToLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StaticPeriodToLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''StaticPeriodToTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StaticPeriodToTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''SelectStaticPeriodToDateBtn control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SelectStaticPeriodToDateBtn As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''StaticPeriodToRFV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StaticPeriodToRFV As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''StaticPeriodToCV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StaticPeriodToCV As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''StaticPeriodCV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StaticPeriodCV As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''StaticPeriodDescLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents StaticPeriodDescLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''PeriodDynamicRB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents PeriodDynamicRB As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''DynamicPeriodLastLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DynamicPeriodLastLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''DynamicPeriodLengthTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DynamicPeriodLengthTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DynamicPeriodLengthRFV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DynamicPeriodLengthRFV As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''DynamicPeriodLengthRV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DynamicPeriodLengthRV As Global.System.Web.UI.WebControls.RangeValidator

    '''<summary>
    '''DynamicPeriodLengthUnitDDL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DynamicPeriodLengthUnitDDL As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DynamicPeriodDescLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DynamicPeriodDescLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''IncludedDataCBL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents IncludedDataCBL As Global.System.Web.UI.WebControls.CheckBoxList

    '''<summary>
    '''IncludedDataCV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents IncludedDataCV As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''NoGroupingRB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NoGroupingRB As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''GroupByRB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents GroupByRB As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''GroupByDDL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents GroupByDDL As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''ResultEntriesLimitCheckerCV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ResultEntriesLimitCheckerCV As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''IncludeGraphsCB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents IncludeGraphsCB As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''SortResultsByLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SortResultsByLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''SortResultsByDDL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SortResultsByDDL As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''LimitNumberOfResultsCB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents LimitNumberOfResultsCB As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''MaximumResultsTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MaximumResultsTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''MaximumResultsRFV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MaximumResultsRFV As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''MaximumResultsRV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MaximumResultsRV As Global.System.Web.UI.WebControls.RangeValidator

    '''<summary>
    '''ManualGenerationRB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ManualGenerationRB As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''AutoGenerationRB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AutoGenerationRB As Global.System.Web.UI.WebControls.RadioButton

    '''<summary>
    '''AutoGenerateNextRunLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AutoGenerateNextRunLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''AutoGenerateNextRunDateTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AutoGenerateNextRunDateTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''AutoGenerateNextRunDateBtn control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AutoGenerateNextRunDateBtn As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''AutoGenerateNextRunDateRFV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AutoGenerateNextRunDateRFV As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''AutoGenerateNextRunDateCV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AutoGenerateNextRunDateCV As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''AutoGenerateAtLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AutoGenerateAtLabel As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''AutoGenerateNextRunTimeTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AutoGenerateNextRunTimeTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''AutoGenerateNextRunTimeRFV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AutoGenerateNextRunTimeRFV As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''AutoGenerateNextRunTimeCV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AutoGenerateNextRunTimeCV As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''NextRunDateCV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents NextRunDateCV As Global.System.Web.UI.WebControls.CustomValidator

    '''<summary>
    '''EnableAutoGeneratePeriodCB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EnableAutoGeneratePeriodCB As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''AutoGeneratePeriodLengthTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AutoGeneratePeriodLengthTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''AutoGeneratePeriodLengthRFV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AutoGeneratePeriodLengthRFV As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''AutoGeneratePeriodLengthRV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AutoGeneratePeriodLengthRV As Global.System.Web.UI.WebControls.RangeValidator

    '''<summary>
    '''AutoGeneratePeriodLengthUnitDDL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents AutoGeneratePeriodLengthUnitDDL As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''MaximumStoredReportsTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MaximumStoredReportsTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''MaximumStoredReportsRFV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MaximumStoredReportsRFV As Global.System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''MaximumStoredReportsRV control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents MaximumStoredReportsRV As Global.System.Web.UI.WebControls.RangeValidator

    '''<summary>
    '''EmailReportCB control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EmailReportCB As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''EmailReportToAddressesTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents EmailReportToAddressesTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''SaveBtn control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SaveBtn As Global.System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''CancelBtn control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents CancelBtn As Global.System.Web.UI.WebControls.LinkButton
End Class
