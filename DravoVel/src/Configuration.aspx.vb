''' <summary>
''' Lets a user view, test and save the database and SMTP settings held by the reporting service
''' agent, which each handler reaches through RemotingClient. On the first request, Page_Load reads
''' both groups of settings into the form. Stored passwords never come back, so the password boxes
''' show a placeholder instead. The test button checks the typed database values against the agent
''' without saving them. Each apply button validates its port, saves its group and redirects back to
''' this page, so that a fresh first request shows the saved values.
''' </summary>
Public Class Configuration
    Inherits MyBasePage

    ''' <summary>
    ''' Stands in for a stored password in the password boxes; every button handler checks for this
    ''' exact text to tell that the user did not retype the password.
    ''' </summary>
    Private Const FakePassword As String = "(password)"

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
        If Not IsPostBack Then
            Dim dbServer As String = Nothing
            Dim dbPort As Integer
            Dim dbName As String = Nothing
            Dim dbUsername As String = Nothing
            Dim dbAuthType As Boolean = Nothing
            Dim smtpServer As String = Nothing

            'Database settings
            RemotingClient.GetReportingServiceAgent().GetDatabaseSettings(dbServer, dbPort, dbName, dbAuthType, dbUsername)
            ' A VB string comparison treats Nothing as equal to "", so the warning also shows when
            ' the agent leaves either value unset.
            DBSettingsWarningParagraph.Visible = (dbServer = "" OrElse dbName = "")
            DBServerNameTxt.Text = dbServer
            DBServerPortTxt.Text = dbPort
            DBDatabaseNameTxt.Text = dbName
            ' True maps to the first list entry; the click handlers read it back with
            ' SelectedIndex = 0, so the list order must stay matched to this.
            If dbAuthType Then
                DBAuthTypeDDL.SelectedIndex = 0
            Else
                DBAuthTypeDDL.SelectedIndex = 1
            End If
            DBUsernameTxt.Text = dbUsername
            ' The placeholder is only set when a username exists, so a setup without credentials
            ' shows an empty password box.
            If dbUsername <> "" Then
                DBPasswordTxt.Attributes.Add("value", FakePassword)
            End If

            'SMTP settings
            Dim smtpPort As Integer
            Dim smtpUsername As String = Nothing
            Dim smtpFrom As String = Nothing
            RemotingClient.GetReportingServiceAgent().GetSmtpSettings(smtpServer, smtpPort, smtpUsername, smtpFrom)
            SmtpServerTxt.Text = smtpServer
            SmtpPortTxt.Text = smtpPort
            SmtpUsernameTxt.Text = smtpUsername
            ' Same rule as the database password: no SMTP username means an empty password box.
            If smtpUsername <> "" Then
                SmtpPasswordTxt.Attributes.Add("value", FakePassword)
            End If
            SmtpFromTxt.Text = smtpFrom
        Else
            'Retain password fields after postbacks
            DBPasswordTxt.Attributes.Add("value", DBPasswordTxt.Text)
            SmtpPasswordTxt.Attributes.Add("value", SmtpPasswordTxt.Text)
        End If
    End Sub

    Private Sub DBTestBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DBTestBtn.Click
        Dim dbServer As String = DBServerNameTxt.Text
        Dim dbName As String = DBDatabaseNameTxt.Text
        Dim dbAuthType As Boolean = (DBAuthTypeDDL.SelectedIndex = 0)
        Dim dbUsername As String = DBUsernameTxt.Text
        Dim dbPassword As String = DBPasswordTxt.Text

        Dim dbPort As Integer = -1
        ' An empty or non-numeric port, or one beyond the Integer range, stays -1 and is rejected.
        ' CInt rounds decimals, so "8080.6" becomes 8081.
        If IsNumeric(DBServerPortTxt.Text) AndAlso Math.Abs(CDbl(DBServerPortTxt.Text)) <= Integer.MaxValue Then dbPort = CInt(DBServerPortTxt.Text)
        ' The range is 0 to 65535 here, while the SMTP handler rejects 0.
        If dbPort < 0 OrElse dbPort > 65535 Then
            ShowAlert("Invalid port number.")
            Exit Sub
        End If

        ' The placeholder would otherwise be sent as the literal password, so the test is refused
        ' until the real one is typed.
        If dbPassword = FakePassword Then
            ShowAlert("Re-enter the password to test database connection.")
            Exit Sub
        End If

        Try
            RemotingClient.GetReportingServiceAgent().TestDatabaseConnection(dbServer, dbPort, dbName, dbAuthType, dbUsername, dbPassword)
            ShowAlert("Database test completed successfully.")
        Catch ex As Exception
            ShowAlert("Database test failed." & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub DBApplyBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DBApplyBtn.Click
        Dim dbServer As String = DBServerNameTxt.Text
        Dim dbName As String = DBDatabaseNameTxt.Text
        Dim dbAuthType As Boolean = (DBAuthTypeDDL.SelectedIndex = 0)
        Dim dbUsername As String = DBUsernameTxt.Text
        Dim dbPassword As String = DBPasswordTxt.Text

        Dim dbPort As Integer = -1
        ' Same parsing as the test handler; for example, "70000" passes the Integer check but
        ' fails the range check below.
        If IsNumeric(DBServerPortTxt.Text) AndAlso Math.Abs(CDbl(DBServerPortTxt.Text)) <= Integer.MaxValue Then dbPort = CInt(DBServerPortTxt.Text)
        If dbPort < 0 OrElse dbPort > 65535 Then
            ShowAlert("Invalid port number.")
            Exit Sub
        End If

        ' The placeholder text is never saved; Nothing is passed in its place.
        If dbPassword = FakePassword Then dbPassword = Nothing

        RemotingClient.GetReportingServiceAgent().SaveDatabaseSettings(dbServer, dbPort, dbName, dbAuthType, dbUsername, dbPassword)

        ' The redirect turns the postback into a fresh request, so Page_Load reloads the saved
        ' values and the placeholders.
        Response.Redirect("Configuration.aspx")
    End Sub

    Private Sub SmtpApplyBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SmtpApplyBtn.Click
        Dim smtpServer As String = SmtpServerTxt.Text
        Dim smtpPort As Integer = -1
        ' An empty or non-numeric port defaults to 25, so "" and "abc" both give 25. A numeric
        ' value beyond the Integer range keeps -1, so "1e20" is rejected.
        If IsNumeric(SmtpPortTxt.Text) Then
            If Math.Abs(CDbl(SmtpPortTxt.Text)) <= Integer.MaxValue Then smtpPort = CInt(SmtpPortTxt.Text)
        Else
            smtpPort = 25
        End If
        If smtpPort < 1 OrElse smtpPort > 65535 Then
            ShowAlert("Invalid port number.")
            Exit Sub
        End If
        Dim smtpUsername As String = SmtpUsernameTxt.Text
        Dim smtpPassword As String = SmtpPasswordTxt.Text
        Dim smtpFrom As String = SmtpFromTxt.Text
        ' As with the database password, an unchanged placeholder is passed as Nothing.
        If smtpPassword = FakePassword Then smtpPassword = Nothing

        RemotingClient.GetReportingServiceAgent().SaveSmtpSettings(smtpServer, smtpPort, smtpUsername, smtpPassword, smtpFrom)

        ' Reloads the page so the saved SMTP values are read back from the agent.
        Response.Redirect("Configuration.aspx")
    End Sub

End Class
