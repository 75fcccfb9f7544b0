Public Class ErrorPage
    Inherits MyBasePage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The text is HTML-encoded before the literal two-character sequence \n becomes <br>, so
        ' the inserted tags survive and nothing else in the message renders as markup.
        ' QueryString is already decoded, and a request without msg shows an empty message.
        Dim Msg As String = Server.HtmlEncode(If(Request.QueryString.Get("msg"), ""))
        Msg = Msg.Replace("\n", "<br>")
        ErrMsgSpan.InnerHtml = Msg

    End Sub

End Class
