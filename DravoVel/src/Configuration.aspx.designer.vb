Option Strict On
Option Explicit On


Partial Public Class Configuration

    '''<summary>
    '''Form1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''DBSettingsWarningParagraph control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DBSettingsWarningParagraph As Global.System.Web.UI.HtmlControls.HtmlGenericControl

    '''<summary>
    '''DBServerNameTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DBServerNameTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DBServerPortTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DBServerPortTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DBDatabaseNameTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DBDatabaseNameTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DBAuthTypeDDL control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DBAuthTypeDDL As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DBUsernameTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DBUsernameTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DBPasswordTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DBPasswordTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''DBTestBtn control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DBTestBtn As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''DBApplyBtn control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents DBApplyBtn As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''SmtpServerTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SmtpServerTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''SmtpPortTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SmtpPortTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''SmtpUsernameTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SmtpUsernameTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''SmtpPasswordTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SmtpPasswordTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''SmtpFromTxt control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SmtpFromTxt As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''SmtpApplyBtn control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SmtpApplyBtn As Global.System.Web.UI.WebControls.Button
End Class
